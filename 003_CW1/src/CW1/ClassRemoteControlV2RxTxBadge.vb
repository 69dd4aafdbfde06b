Namespace CW1
''' <summary>
''' A small RX or TX tag under a VFO readout: the <see cref="Control.Text"/> in a pill, filled with
''' the lamp's <see cref="ClassRemoteControlV2Led.OnColor"/> while it is on, an outline when not.
''' </summary>
Public Class ClassRemoteControlV2RxTxBadge
    Inherits ClassRemoteControlV2Led

    Public Sub New()
        Size = New Size(28, 14)
    End Sub

    Protected Overrides Sub OnTextChanged(e As EventArgs)
        MyBase.OnTextChanged(e)
        Invalidate()
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim g = e.Graphics
        ClassRemoteControlV2CheckBox.PaintBackground(Me, g)
        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        Dim pill As New Rectangle(0, 0, Width - 1, Height - 1)
        Using path = ClassRemoteControlV2RigButton.RoundedPath(pill, Math.Max(1, Math.Min(pill.Height \ 2, 6)))
            If IsOn Then
                Using fill As New SolidBrush(OnColor)
                    g.FillPath(fill, path)
                End Using
            Else
                Using outline As New Pen(ClassRemoteControlV2Theme.SurfaceDivider)
                    g.DrawPath(outline, path)
                End Using
            End If
        End Using
        Using badgeFont = ClassRemoteControlV2Theme.MicroFont()
            TextRenderer.DrawText(g, Text, badgeFont, ClientRectangle,
                If(IsOn, ClassRemoteControlV2Theme.ReadoutWell, ClassRemoteControlV2Theme.EngravedDim),
                TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter Or TextFormatFlags.SingleLine Or TextFormatFlags.NoPadding)
        End Using
    End Sub

End Class
End Namespace
