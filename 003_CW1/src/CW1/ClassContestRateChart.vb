Namespace CW1
''' <summary>
''' The rate strip of the contest window: a dark well with an hourly grid and the QSO/h scale the
''' run's rate is read against.
''' </summary>
Public Class ClassContestRateChart
    Inherits Control

    Public Sub New()
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint Or
                 ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw, True)
        BackColor = ClassRemoteControlV2Theme.ReadoutWell
        Size = New Size(300, 80)
        TabStop = False
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim g = e.Graphics
        g.Clear(BackColor)
        Using grid As New Pen(ClassRemoteControlV2Theme.Hairline),
              edge As New Pen(ClassRemoteControlV2Theme.ReadoutWellEdge),
              caption = ClassRemoteControlV2Theme.MicroFont()
            ' Quarter lines for 0, 50, 100 and 150 QSO/h; a vertical line every tenth of the width.
            For i = 1 To 3
                Dim y = Height - 1 - (Height - 14) * i \ 3
                g.DrawLine(grid, 28, y, Width - 2, y)
                TextRenderer.DrawText(g, (i * 50).ToString(), caption, New Point(2, y - 6), ClassRemoteControlV2Theme.EngravedDim)
            Next
            For i = 1 To 9
                Dim x = 28 + (Width - 30) * i \ 10
                g.DrawLine(grid, x, 12, x, Height - 2)
            Next
            TextRenderer.DrawText(g, "QSO/h", caption, New Point(30, 0), ClassRemoteControlV2Theme.EngravedLight)
            g.DrawRectangle(edge, 0, 0, Width - 1, Height - 1)
        End Using
    End Sub

End Class
End Namespace
