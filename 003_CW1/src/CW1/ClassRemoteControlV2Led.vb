Namespace CW1
''' <summary>A round status lamp: <see cref="OnColor"/> with a soft halo when lit, <see cref="OffColor"/> when dark.</summary>
Public Class ClassRemoteControlV2Led
    Inherits Control

    Public Sub New()
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint Or
                 ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw Or
                 ControlStyles.SupportsTransparentBackColor, True)
        BackColor = Color.Transparent
        Size = New Size(12, 12)
        TabStop = False
    End Sub

    Private _isOn As Boolean

    Public Property IsOn As Boolean
        Get
            Return _isOn
        End Get
        Set(value As Boolean)
            If _isOn = value Then Return
            _isOn = value
            Invalidate()
        End Set
    End Property

    Private _onColor As Color = ClassRemoteControlV2Theme.LedGreenOn

    Public Property OnColor As Color
        Get
            Return _onColor
        End Get
        Set(value As Color)
            _onColor = value
            Invalidate()
        End Set
    End Property

    Private _offColor As Color = ClassRemoteControlV2Theme.LedGreenOff

    Public Property OffColor As Color
        Get
            Return _offColor
        End Get
        Set(value As Color)
            _offColor = value
            Invalidate()
        End Set
    End Property

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        PaintLamp(e.Graphics, ClientRectangle, _isOn, _onColor, _offColor)
    End Sub

    ''' <summary>Draws a lamp filling <paramref name="bounds"/>; shared with the trainer console LED.</summary>
    Friend Shared Sub PaintLamp(g As Graphics, bounds As Rectangle, lit As Boolean, onColour As Color, offColour As Color)
        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        Dim d As Integer = Math.Min(bounds.Width, bounds.Height) - 1
        If d < 2 Then Return
        Dim lamp As New Rectangle(bounds.X + (bounds.Width - d) \ 2, bounds.Y + (bounds.Height - d) \ 2, d, d)
        If lit Then
            Using halo As New SolidBrush(Color.FromArgb(70, onColour))
                g.FillEllipse(halo, lamp)
            End Using
            lamp.Inflate(-Math.Max(1, d \ 6), -Math.Max(1, d \ 6))
        End If
        Using brush As New SolidBrush(If(lit, onColour, offColour)),
              rim As New Pen(Color.FromArgb(120, Color.Black))
            g.FillEllipse(brush, lamp)
            g.DrawEllipse(rim, lamp)
        End Using
    End Sub

End Class
End Namespace
