Imports System.ComponentModel

Namespace CW1
''' <summary>
''' A horizontal console slider: an optional engraved <see cref="Label"/> with the
''' <see cref="ValueText"/> at the right above a thin track and a round thumb. Drag, click, wheel
''' and the arrow keys move it; only those user moves raise <see cref="ValueChanged"/>.
''' </summary>
Public Class ClassRemoteControlV2Slider
    Inherits Control

    Public Event ValueChanged As EventHandler

    Private Const ThumbSize As Integer = 14
    Private Const LabelRow As Integer = 20

    Private _dragging As Boolean

    Public Sub New()
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint Or
                 ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw Or
                 ControlStyles.SupportsTransparentBackColor Or ControlStyles.Selectable, True)
        BackColor = Color.Transparent
        Size = New Size(240, 30)
        TabStop = True
        Cursor = Cursors.Hand
    End Sub

    Private _minimum As Integer = 0

    <DefaultValue(0)>
    Public Property Minimum As Integer
        Get
            Return _minimum
        End Get
        Set(value As Integer)
            _minimum = value
            If _value < _minimum Then _value = _minimum
            Invalidate()
        End Set
    End Property

    Private _maximum As Integer = 100

    <DefaultValue(100)>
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

    ''' <summary>Clamped to the bounds in force; setting it from code raises no event.</summary>
    <DefaultValue(0)>
    Public Property Value As Integer
        Get
            Return _value
        End Get
        Set(v As Integer)
            Dim clamped = Math.Max(_minimum, Math.Min(_maximum, v))
            If clamped = _value Then Return
            _value = clamped
            Invalidate()
        End Set
    End Property

    Private _label As String = ""

    Public Property Label As String
        Get
            Return _label
        End Get
        Set(v As String)
            _label = If(v, "")
            Invalidate()
        End Set
    End Property

    Private _valueText As String = ""

    ''' <summary>The readout beside the track; empty shows the bare value.</summary>
    Public Property ValueText As String
        Get
            Return _valueText
        End Get
        Set(v As String)
            _valueText = If(v, "")
            Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' A user move. The number of the old value in <see cref="ValueText"/> follows the new one,
    ''' so "3 min" becomes "4 min" without a handler; a handler may set its own text after.
    ''' </summary>
    Private Sub MoveTo(v As Integer)
        Dim clamped = Math.Max(_minimum, Math.Min(_maximum, v))
        If clamped = _value Then Return
        Dim oldText = _value.ToString()
        _value = clamped
        If _valueText.Contains(oldText) Then _valueText = _valueText.Replace(oldText, _value.ToString())
        Invalidate()
        RaiseEvent ValueChanged(Me, EventArgs.Empty)
    End Sub

    Private Function TrackRect() As Rectangle
        Dim top As Integer = If(_label.Length > 0, LabelRow, 0)
        Dim right As Integer = If(_label.Length > 0, Width, Width - 60)
        Return New Rectangle(ThumbSize \ 2, top + (Height - top) \ 2 - 2, Math.Max(1, right - ThumbSize), 4)
    End Function

    Private Function ValueAt(x As Integer) As Integer
        Dim track = TrackRect()
        Dim fraction = Math.Max(0.0, Math.Min(1.0, (x - track.X) / CDbl(track.Width)))
        Return _minimum + CInt(Math.Round(fraction * (_maximum - _minimum)))
    End Function

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        If e.Button <> MouseButtons.Left OrElse Not Enabled Then Return
        Focus()
        _dragging = True
        MoveTo(ValueAt(e.X))
    End Sub

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        If _dragging Then MoveTo(ValueAt(e.X))
    End Sub

    Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
        MyBase.OnMouseUp(e)
        _dragging = False
    End Sub

    Protected Overrides Sub OnMouseWheel(e As MouseEventArgs)
        MyBase.OnMouseWheel(e)
        If Enabled Then MoveTo(_value + Math.Sign(e.Delta))
    End Sub

    Protected Overrides Function IsInputKey(keyData As Keys) As Boolean
        Select Case keyData
            Case Keys.Left, Keys.Right, Keys.Up, Keys.Down
                Return True
        End Select
        Return MyBase.IsInputKey(keyData)
    End Function

    Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
        MyBase.OnKeyDown(e)
        Select Case e.KeyCode
            Case Keys.Left, Keys.Down : MoveTo(_value - 1)
            Case Keys.Right, Keys.Up : MoveTo(_value + 1)
            Case Else : Return
        End Select
        e.Handled = True
    End Sub

    Protected Overrides Sub OnEnabledChanged(e As EventArgs)
        MyBase.OnEnabledChanged(e)
        Invalidate()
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
        Dim g = e.Graphics
        ClassRemoteControlV2CheckBox.PaintBackground(Me, g)
        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        Dim shown As String = If(_valueText.Length > 0, _valueText, _value.ToString())
        Dim textColour As Color = If(Enabled, ClassRemoteControlV2Theme.TextStrong, ClassRemoteControlV2Theme.TextDisabled)
        If _label.Length > 0 Then
            Using labelFont As New Font("Segoe UI", 8.0F, FontStyle.Bold, GraphicsUnit.Point)
                TextRenderer.DrawText(g, _label, labelFont, New Rectangle(0, 0, Width, LabelRow),
                    If(Enabled, ClassRemoteControlV2Theme.EngravedLight, ClassRemoteControlV2Theme.TextDisabled),
                    TextFormatFlags.Left Or TextFormatFlags.VerticalCenter Or TextFormatFlags.SingleLine)
                TextRenderer.DrawText(g, shown, Font, New Rectangle(0, 0, Width, LabelRow), textColour,
                    TextFormatFlags.Right Or TextFormatFlags.VerticalCenter Or TextFormatFlags.SingleLine)
            End Using
        Else
            TextRenderer.DrawText(g, shown, Font, New Rectangle(Width - 56, 0, 56, Height), textColour,
                TextFormatFlags.Right Or TextFormatFlags.VerticalCenter Or TextFormatFlags.SingleLine)
        End If

        Dim track = TrackRect()
        Dim span = Math.Max(1, _maximum - _minimum)
        Dim thumbX As Integer = track.X + CInt((_value - _minimum) / CDbl(span) * track.Width)
        Using well As New SolidBrush(ClassRemoteControlV2Theme.ReadoutWell),
              fill As New SolidBrush(If(Enabled, ClassRemoteControlV2Theme.AccentColor, ClassRemoteControlV2Theme.SurfaceSelected))
            g.FillRectangle(well, track)
            g.FillRectangle(fill, track.X, track.Y, thumbX - track.X, track.Height)
        End Using
        Dim thumb As New Rectangle(thumbX - ThumbSize \ 2, track.Y + track.Height \ 2 - ThumbSize \ 2, ThumbSize, ThumbSize)
        Using face As New SolidBrush(If(Enabled, ClassRemoteControlV2Theme.TextPrimary, ClassRemoteControlV2Theme.TextDisabled)),
              rim As New Pen(If(Focused AndAlso ShowFocusCues, ClassRemoteControlV2Theme.DigitActive, ClassRemoteControlV2Theme.SurfaceControlBorder), 2.0F)
            g.FillEllipse(face, thumb)
            g.DrawEllipse(rim, thumb)
        End Using
    End Sub

End Class
End Namespace
