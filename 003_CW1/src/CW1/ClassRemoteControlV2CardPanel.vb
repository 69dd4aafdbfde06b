' Panel filled with the theme card face, double-buffered and redrawn on resize so its border
' follows the current size.
Namespace CW1

''' <summary>Paints a subtle 1px border</summary>
Public Class ClassRemoteControlV2CardPanel : Inherits Panel

    Public Sub New()
        MyBase.New()
        Me.SetStyle(ControlStyles.OptimizedDoubleBuffer Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint Or ControlStyles.ResizeRedraw, True)
        Me.BackColor = ClassRemoteControlV2Theme.CardFace
    End Sub


    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        MyBase.OnPaint(e)

        Using pen As New Pen(ClassRemoteControlV2Theme.CardBorder, 1.0F)
            ' Subtracting one keeps the right and bottom lines inside the client area, because
            ' DrawRectangle covers width plus one pixels.
            e.Graphics.DrawRectangle(pen, 0, 0, Me.Width - 1, Me.Height - 1)
        End Using
    End Sub

End Class

End Namespace
