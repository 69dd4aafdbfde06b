' A custom-painted numeric stepper: a pill with a minus zone on the left, a plus zone on the
' right, and a label above the value in between. Clicks, held presses, the mouse wheel and arrow,
' Home and End keys all go through StepBy, which clamps to Minimum..Maximum, repaints and raises
' ValueChanged. Hover and pressed directions (-1, 0 or 1) are shared between the mouse handlers
' and OnPaint. StopRepeat clears the pressed state on mouse up, mouse leave or disable.
Imports System.ComponentModel

Namespace CW1
Public Class ClassRemoteControlV2Stepper
    Inherits Control

    ''' <summary>
    ''' Raised only from StepBy. Setting Value, Minimum or Maximum in code changes _value silently.
    ''' </summary>
    Public Event ValueChanged(newValue As Integer)

    ''' <summary>
    ''' Width of each end zone in pixels. DirectionAt and OnPaint both use it, so hit testing and
    ''' drawing stay aligned.
    ''' </summary>
    Private Const ButtonWidth As Integer = 44
    ''' <summary>
    ''' A held press steps once at once, again at 400 ms, then every 70 ms: one second of holding
    ''' gives about 10 steps.
    ''' </summary>
    Private Const FirstRepeatMs As Integer = 400
    Private Const NextRepeatMs As Integer = 70

    ''' <summary>
    ''' Its Tick drives repeated steps while a button is held; it is disposed with the control.
    ''' </summary>
    Private ReadOnly _repeatTimer As New Timer()

    Public Sub New()
        SetStyle(ControlStyles.AllPaintingInWmPaint Or
                 ControlStyles.UserPaint Or
                 ControlStyles.ResizeRedraw Or
                 ControlStyles.OptimizedDoubleBuffer Or
                 ControlStyles.SupportsTransparentBackColor, True)
        BackColor = Color.Transparent
        Size = New Size(124, 44)
        TabStop = True
        AccessibleRole = AccessibleRole.SpinButton
        AddHandler _repeatTimer.Tick, AddressOf OnRepeatTick
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then _repeatTimer.Dispose()
        MyBase.Dispose(disposing)
    End Sub

    Private _minimum As Integer = 0

    <DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)>
    Public Property Minimum As Integer
        Get
            Return _minimum
        End Get
        Set(value As Integer)
            _minimum = value
            ' Only pulls the value up. Maximum is not adjusted, so Minimum may exceed Maximum.
            If _value < _minimum Then _value = _minimum
            Invalidate()
        End Set
    End Property

    Private _maximum As Integer = 100

    <DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)>
    Public Property Maximum As Integer
        Get
            Return _maximum
        End Get
        Set(value As Integer)
            _maximum = value
            If _value > _maximum Then _value = _maximum
            Invalidate()
        End Set
    End Property

    Private _value As Integer = 0

    <DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)>
    Public Property Value As Integer
        Get
            Return _value
        End Get
        Set(v As Integer)
            ' The minimum is applied last, so it wins when Minimum > Maximum: with min 10, max 5
            ' and v 7, Min gives 5 and Max gives 10.
            Dim clamped As Integer = Math.Max(_minimum, Math.Min(_maximum, v))
            If clamped <> _value Then
                _value = clamped
                Invalidate()
            End If
        End Set
    End Property

    Private _label As String = ""

    <DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)>
    Public Property Label As String
        Get
            Return _label
        End Get
        Set(v As String)
            ' Nothing becomes an empty string, so OnPaint always has text to draw.
            _label = If(v, "")
            Invalidate()
        End Set
    End Property

    Friend Sub StepBy(delta As Integer)
        ' With 0..100, value 98 and delta 5, 103 clamps to 100 and the event carries 100. A
        ' further step returns early with no event.
        Dim clamped As Integer = Math.Max(_minimum, Math.Min(_maximum, _value + delta))
        If clamped = _value Then Return
        _value = clamped
        Invalidate()
        RaiseEvent ValueChanged(_value)
    End Sub

    Private Function DirectionAt(x As Integer) As Integer
        ' The left zone is tested first, so on a narrow control where the zones overlap, the
        ' overlap counts as minus. At the default width of 124: x 0-43 gives -1, 44-79 gives 0 and
        ' 80-123 gives 1.
        If x < ButtonWidth Then Return -1
        If x >= Width - ButtonWidth Then Return 1
        Return 0
    End Function

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        If e.Button <> MouseButtons.Left Then Return
        _pressedDirection = DirectionAt(e.X)
        ' Clicks in the middle zone neither step nor start the timer.
        If _pressedDirection = 0 Then Return
        ' Stepping before the timer starts means a single click always moves by one.
        StepBy(_pressedDirection)
        ' Repeat while held, handled by the timer.
        _repeatTimer.Interval = FirstRepeatMs
        _repeatTimer.Start()
        Invalidate()
    End Sub

    Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
        MyBase.OnMouseUp(e)
        StopRepeat()
    End Sub

    Private _hoverDirection As Integer = 0
    Private _pressedDirection As Integer = 0

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        Dim dir As Integer = DirectionAt(e.X)
        ' Repaints only when the cursor crosses into a different zone.
        If dir = _hoverDirection Then Return
        _hoverDirection = dir
        Invalidate()
    End Sub

    Protected Overrides Sub OnMouseLeave(e As EventArgs)
        MyBase.OnMouseLeave(e)
        _hoverDirection = 0
        StopRepeat()
    End Sub

    Protected Overrides Sub OnMouseWheel(e As MouseEventArgs)
        MyBase.OnMouseWheel(e)
        ' Integer division drops partial scrolls: 60 against a standard 120 gives 0, 240 gives 2
        ' steps, and negative deltas step down.
        Dim notches As Integer = e.Delta \ SystemInformation.MouseWheelScrollDelta
        If notches = 0 Then Return
        StepBy(notches)
    End Sub

    Protected Overrides Sub OnEnabledChanged(e As EventArgs)
        MyBase.OnEnabledChanged(e)
        If Not Enabled Then StopRepeat()
        Invalidate()
    End Sub

    Private Sub OnRepeatTick(sender As Object, e As EventArgs)
        ' Switching the interval on the first tick turns the 400 ms delay into the 70 ms rate. At
        ' a limit the timer keeps ticking but StepBy returns without an event.
        _repeatTimer.Interval = NextRepeatMs
        StepBy(_pressedDirection)
    End Sub

    Private Sub StopRepeat()
        _repeatTimer.Stop()
        ' Repaints only if a press was actually active, so a plain mouse up over the middle is
        ' cheap.
        If _pressedDirection <> 0 Then
            _pressedDirection = 0
            Invalidate()
        End If
    End Sub

    Protected Overrides Function IsInputKey(keyData As Keys) As Boolean
        ' Claiming these keys keeps them from being used for focus navigation, so they reach
        ' OnKeyDown. keyData includes modifiers, so only the bare keys match.
        Select Case keyData
            Case Keys.Left, Keys.Right, Keys.Down, Keys.Up, Keys.Home, Keys.End
                Return True
            Case Else
                Return MyBase.IsInputKey(keyData)
        End Select
    End Function

    Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
        MyBase.OnKeyDown(e)
        Select Case e.KeyCode
            Case Keys.Left, Keys.Down
                StepBy(-1)
            Case Keys.Right, Keys.Up
                StepBy(1)
            Case Keys.Home
                ' Jumping through StepBy as a delta keeps the clamping and the ValueChanged event.
                StepBy(_minimum - _value)
            Case Keys.End
                StepBy(_maximum - _value)
            Case Else
                ' Other keys leave e.Handled untouched.
                Return
        End Select
        e.Handled = True
    End Sub

    Protected Overrides Sub OnGotFocus(e As EventArgs)
        MyBase.OnGotFocus(e)
        Invalidate()
    End Sub

    Protected Overrides Sub OnLostFocus(e As EventArgs)
        MyBase.OnLostFocus(e)
        Invalidate()
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim g As Graphics = e.Graphics
        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        g.TextRenderingHint = Drawing.Text.TextRenderingHint.ClearTypeGridFit

        ' Shrinking by one pixel keeps the 1-pixel border inside the client area.
        Dim rect As Rectangle = New Rectangle(0, 0, Width - 1, Height - 1)
        ' Half the height gives fully rounded ends: a default height of 44 yields a rect height of
        ' 43 and radius 21.
        Dim radius As Integer = rect.Height \ 2

        Using path = PillPath(rect, radius)
            Using bg As New SolidBrush(ClassRemoteControlV2Theme.SurfaceControl)
                g.FillPath(bg, path)
            End Using

            ' Hover wash: whichever zone is under the cursor gets a subtle tint,
            ' or a stronger one when pressed.
            Dim active As Integer = If(_pressedDirection <> 0, _pressedDirection, _hoverDirection)
            If Enabled AndAlso active <> 0 Then
                Dim pressed As Boolean = _pressedDirection <> 0
                Using wash As New SolidBrush(If(pressed, ClassRemoteControlV2Theme.DigitActive, ClassRemoteControlV2Theme.SurfaceControlHover))
                    ' Clipping to the pill keeps the rectangular wash off the rounded corners; the
                    ' prior clip is restored afterward.
                    Dim oldClip As Region = g.Clip
                    g.SetClip(path)
                    ' x is 0 for the minus zone or Width - ButtonWidth for the plus zone, which is
                    ' 80 at the default width.
                    g.FillRectangle(wash, If(active < 0, 0, Width - ButtonWidth), 0, ButtonWidth, Height)
                    g.Clip = oldClip
                    oldClip.Dispose()
                End Using
            End If

            Using border As New Pen(ClassRemoteControlV2Theme.SurfaceControlBorder, 1.0F)
                g.DrawPath(border, path)
            End Using
        End Using

        Dim strongCol As Color = If(Enabled, ClassRemoteControlV2Theme.TextStrong, ClassRemoteControlV2Theme.TextDisabled)
        Dim dimCol As Color = If(Enabled, ClassRemoteControlV2Theme.EngravedDim, ClassRemoteControlV2Theme.TextDisabled)
        Using sf As New StringFormat With {.Alignment = StringAlignment.Center, .LineAlignment = StringAlignment.Center}
            Using symbolFont As New Font("Segoe UI", 16.0F, FontStyle.Regular, GraphicsUnit.Pixel),
                  valueFont As New Font("Segoe UI", 15.0F, FontStyle.Bold, GraphicsUnit.Pixel),
                  labelFont As New Font("Segoe UI", 10.0F, FontStyle.Regular, GraphicsUnit.Pixel),
                  symbolBrush As New SolidBrush(strongCol),
                  valueBrush As New SolidBrush(strongCol),
                  dimBrush As New SolidBrush(dimCol)
                ' Draws the U+2212 minus sign rather than a hyphen, so it matches the width of the
                ' plus.
                g.DrawString(ChrW(&H2212), symbolFont, symbolBrush, New RectangleF(0, 0, ButtonWidth, Height), sf)
                g.DrawString("+", symbolFont, symbolBrush, New RectangleF(Width - ButtonWidth, 0, ButtonWidth, Height), sf)
                ' Label + value share the zone between the buttons: descriptor up top
                ' and the engraved readout just below it, grouped together.
                g.DrawString(_label, labelFont, dimBrush, New RectangleF(0, 3, Width, 13), sf)
                g.DrawString(_value.ToString(), valueFont, valueBrush, New RectangleF(ButtonWidth, 15, Width - ButtonWidth * 2, Height - 17), sf)
            End Using
        End Using

        ' A dotted pill 2 pixels inside the border marks keyboard focus when focus cues are shown.
        If Focused AndAlso ShowFocusCues Then
            Using cue As New Pen(ClassRemoteControlV2Theme.DigitActive, 1.0F) With {.DashStyle = Drawing2D.DashStyle.Dot},
                  cuePath = PillPath(Rectangle.Inflate(rect, -2, -2), radius - 2)
                g.DrawPath(cue, cuePath)
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Builds two 180-degree arcs of diameter 2*radius, left from bottom to top and right from top
    ''' to bottom. CloseFigure joins them with straight top and bottom edges, which assumes rect is
    ''' at least that diameter wide.
    ''' </summary>
    Private Shared Function PillPath(rect As Rectangle, radius As Integer) As Drawing2D.GraphicsPath
        Dim path As New Drawing2D.GraphicsPath()
        Dim d As Integer = radius * 2
        path.AddArc(rect.X, rect.Y, d, d, 90.0F, 180.0F)
        path.AddArc(rect.Right - d, rect.Y, d, d, 270.0F, 180.0F)
        path.CloseFigure()
        Return path
    End Function

End Class
End Namespace
