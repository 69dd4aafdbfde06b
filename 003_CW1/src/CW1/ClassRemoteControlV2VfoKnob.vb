Imports System.ComponentModel

Namespace CW1
''' <summary>
''' The VFO tuning knob: a round knob with finger dimples and an index mark that turns with it.
''' Dragging round the centre turns it, one step per 15 degrees; the wheel gives one step per
''' click, ten with Shift. Each turn is reported through <see cref="TuneDelta"/>.
''' </summary>
Public Class ClassRemoteControlV2VfoKnob
    Inherits Control

    ''' <summary>Steps turned: positive clockwise (up in frequency).</summary>
    Public Event TuneDelta(delta As Integer)

    Private Const DegreesPerStep As Double = 15.0

    Private _angle As Double
    Private _dragAngle As Double
    Private _dragging As Boolean

    Public Sub New()
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint Or
                 ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw Or
                 ControlStyles.SupportsTransparentBackColor, True)
        BackColor = Color.Transparent
        Size = New Size(76, 76)
        Cursor = Cursors.Hand
    End Sub

    <DefaultValue(False)>
    Public Property DimWhenDisabled As Boolean

    Private Sub TurnBy(steps As Integer)
        If steps = 0 OrElse Not Enabled Then Return
        _angle = (_angle + steps * DegreesPerStep) Mod 360.0
        Invalidate()
        RaiseEvent TuneDelta(steps)
    End Sub

    ''' <summary>Clockwise screen angle of <paramref name="p"/> round the centre, in degrees.</summary>
    Private Function AngleAt(p As Point) As Double
        Return Math.Atan2(p.Y - Height / 2.0, p.X - Width / 2.0) * 180.0 / Math.PI
    End Function

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        If e.Button <> MouseButtons.Left Then Return
        _dragging = True
        _dragAngle = AngleAt(e.Location)
    End Sub

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        If Not _dragging Then Return
        Dim delta = AngleAt(e.Location) - _dragAngle
        If delta > 180 Then delta -= 360
        If delta < -180 Then delta += 360
        Dim steps = CInt(Math.Truncate(delta / DegreesPerStep))
        If steps = 0 Then Return
        _dragAngle += steps * DegreesPerStep
        TurnBy(steps)
    End Sub

    Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
        MyBase.OnMouseUp(e)
        _dragging = False
    End Sub

    Protected Overrides Sub OnMouseWheel(e As MouseEventArgs)
        MyBase.OnMouseWheel(e)
        Dim clicks = e.Delta \ SystemInformation.MouseWheelScrollDelta
        TurnBy(clicks * If((ModifierKeys And Keys.Shift) = Keys.Shift, 10, 1))
    End Sub

    Protected Overrides Sub OnEnabledChanged(e As EventArgs)
        MyBase.OnEnabledChanged(e)
        Invalidate()
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim g = e.Graphics
        ClassRemoteControlV2CheckBox.PaintBackground(Me, g)
        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        Dim d = Math.Min(Width, Height) - 3
        If d < 10 Then Return
        Dim knob As New Rectangle((Width - d) \ 2, (Height - d) \ 2, d, d)
        Dim cx = knob.X + d / 2.0, cy = knob.Y + d / 2.0
        Using body As New Drawing2D.LinearGradientBrush(knob, ClassRemoteControlV2Theme.SurfaceControlHover, ClassRemoteControlV2Theme.ReadoutWell, 60.0F),
              rim As New Pen(ClassRemoteControlV2Theme.SurfaceControlBorder, 1.5F)
            g.FillEllipse(body, knob)
            g.DrawEllipse(rim, knob)
        End Using
        ' Finger dimples round the rim and the index mark, all turning with the knob.
        Using dimple As New SolidBrush(ClassRemoteControlV2Theme.SurfaceDivider),
              index As New SolidBrush(If(Enabled, ClassRemoteControlV2Theme.DigitActive, ClassRemoteControlV2Theme.TextDisabled))
            For i = 0 To 11
                Dim a = (_angle + i * 30.0 - 90.0) * Math.PI / 180.0
                Dim r = d * 0.4
                g.FillEllipse(dimple, CSng(cx + r * Math.Cos(a) - 2), CSng(cy + r * Math.Sin(a) - 2), 4.0F, 4.0F)
            Next
            Dim ia = (_angle - 90.0) * Math.PI / 180.0
            Dim ir = d * 0.27
            g.FillEllipse(index, CSng(cx + ir * Math.Cos(ia) - 3), CSng(cy + ir * Math.Sin(ia) - 3), 6.0F, 6.0F)
        End Using
        ClassRemoteControlV2DisabledVeil.PaintIfDisabled(Me, g, DimWhenDisabled)
    End Sub

End Class
End Namespace
