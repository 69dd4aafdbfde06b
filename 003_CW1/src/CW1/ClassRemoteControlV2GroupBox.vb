Namespace CW1
''' <summary>A group frame in the card style: a 1 px card border with the title in section text.</summary>
Public Class ClassRemoteControlV2GroupBox
    Inherits GroupBox

    Public Sub New()
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint Or
                 ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw Or
                 ControlStyles.SupportsTransparentBackColor, True)
        BackColor = Color.Transparent
        ForeColor = ClassRemoteControlV2Theme.TextSection
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim g = e.Graphics
        ClassRemoteControlV2CheckBox.PaintBackground(Me, g)
        Dim textSize = TextRenderer.MeasureText(Text, Font)
        ' The frame runs through the middle of the title line, broken where the title sits.
        Dim top As Integer = textSize.Height \ 2
        Using pen As New Pen(ClassRemoteControlV2Theme.CardBorder)
            g.DrawRectangle(pen, 0, top, Width - 1, Height - top - 1)
        End Using
        If Text.Length > 0 Then
            Dim titleRect As New Rectangle(8, 0, textSize.Width, textSize.Height)
            Using back As New SolidBrush(If(BackColor.A = 255, BackColor, If(Parent IsNot Nothing, Parent.BackColor, ClassRemoteControlV2Theme.PanelBase)))
                g.FillRectangle(back, titleRect)
            End Using
            TextRenderer.DrawText(g, Text, Font, titleRect, If(Enabled, ForeColor, ClassRemoteControlV2Theme.TextDisabled), TextFormatFlags.SingleLine)
        End If
    End Sub

End Class
End Namespace
