' Paints a radio button as a rounded pill-shaped segment instead of the standard circle glyph. The
' fill, border and text colours come from the shared theme and depend on whether the button is
' checked, enabled and focused.
Namespace CW1
Public Class ClassRemoteControlV2SegmentedRadioButton
    Inherits ClassRemoteControlV2RadioButton

    Public Sub New()
        ' AutoSize is turned off so the fixed 100 by 44 pixel size is kept.
        AutoSize = False
        Size = New Size(100, 44)
        Cursor = Cursors.Hand
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim g = e.Graphics
        g.Clear(BackColor)
        ' Below 8 pixels the inset rectangle would be 3 pixels or less (a width of 7 gives 2), so
        ' only the background is cleared.
        If Width < 8 OrElse Height < 8 Then
            Return
        End If

        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        ' The rectangle is inset by 2 on the left and top and by 3 on the right and bottom, so the
        ' stroke stays inside the control: 100 by 44 gives 95 by 39.
        Dim rect = New Rectangle(2, 2, Width - 5, Height - 5)
        ' The smaller side, 39 by default, sets the arc size so each end is a full semicircle.
        ' CloseFigure joins the two arcs with straight top and bottom edges.
        Dim diameter = Math.Min(rect.Width, rect.Height)
        Using path As New Drawing2D.GraphicsPath()
            path.AddArc(rect.Left, rect.Top, diameter, diameter, 90.0F, 180.0F)
            path.AddArc(rect.Right - diameter, rect.Top, diameter, diameter, 270.0F, 180.0F)
            path.CloseFigure()

            Dim fill = If(Checked,
                If(Enabled, ClassRemoteControlV2Theme.AccentColor, ClassRemoteControlV2Theme.SurfaceSelected),
                ClassRemoteControlV2Theme.SurfaceControl)
            Using brush As New SolidBrush(fill)
                g.FillPath(brush, path)
            End Using

            Dim border = If(Checked OrElse Focused,
                ClassRemoteControlV2Theme.AccentColor,
                ClassRemoteControlV2Theme.SurfaceDivider)
            Using pen As New Pen(border, If(Focused AndAlso ShowFocusCues, 2.0F, 1.0F))
                g.DrawPath(pen, path)
            End Using

            ' Checked and enabled text uses ReadoutWell to contrast with the accent fill.
            Dim textColor = If(Checked AndAlso Enabled,
                ClassRemoteControlV2Theme.ReadoutWell,
                If(Enabled OrElse Checked, ClassRemoteControlV2Theme.TextPrimary, ClassRemoteControlV2Theme.TextDisabled))
            TextRenderer.DrawText(g, Text, Font, rect, textColor,
                TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter Or
                TextFormatFlags.SingleLine)
        End Using
    End Sub
End Class
End Namespace
