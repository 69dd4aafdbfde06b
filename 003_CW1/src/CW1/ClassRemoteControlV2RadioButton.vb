Namespace CW1
''' <summary>
''' The console option button: a 16 px ring with an accent dot when checked and the text beside
''' it, laid out like <see cref="ClassRemoteControlV2CheckBox"/>.
''' </summary>
Public Class ClassRemoteControlV2RadioButton
    Inherits RadioButton

    Public Sub New()
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint Or
                 ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw Or
                 ControlStyles.SupportsTransparentBackColor, True)
        BackColor = Color.Transparent
        ForeColor = ClassRemoteControlV2Theme.TextPrimary
        Cursor = Cursors.Hand
    End Sub

    Public Overrides Function GetPreferredSize(proposedSize As Size) As Size
        Return ClassRemoteControlV2CheckBox.PreferredIndicatorSize(Me)
    End Function

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim g = e.Graphics
        ClassRemoteControlV2CheckBox.PaintBackground(Me, g)
        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        Dim size = ClassRemoteControlV2CheckBox.IndicatorSize
        Dim ring As New Rectangle(0, (Height - size) \ 2, size - 1, size - 1)
        Using well As New SolidBrush(ClassRemoteControlV2Theme.ReadoutWell),
              border As New Pen(If(Focused AndAlso ShowFocusCues, ClassRemoteControlV2Theme.DigitActive, ClassRemoteControlV2Theme.SurfaceControlBorder))
            g.FillEllipse(well, ring)
            g.DrawEllipse(border, ring)
        End Using
        If Checked Then
            Using dot As New SolidBrush(If(Enabled, ClassRemoteControlV2Theme.AccentColor, ClassRemoteControlV2Theme.TextDisabled))
                g.FillEllipse(dot, Rectangle.Inflate(ring, -4, -4))
            End Using
        End If
        ClassRemoteControlV2CheckBox.DrawIndicatorText(Me, g)
    End Sub

End Class
End Namespace
