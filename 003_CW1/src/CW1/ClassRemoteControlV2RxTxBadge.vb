Namespace CW1
''' <summary>
''' A small RX or TX tag under a VFO readout: the <see cref="Control.Text"/> in a pill, filled with
''' <see cref="OnColor"/> while <see cref="IsOn"/>, an outline when not.
''' </summary>
Public Class ClassRemoteControlV2RxTxBadge
    Inherits Control

    Public Sub New()
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint Or
                 ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw Or
                 ControlStyles.SupportsTransparentBackColor, True)
        BackColor = Color.Transparent
        Size = New Size(28, 14)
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
            If _isOn Then
                Using fill As New SolidBrush(_onColor)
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
                If(_isOn, ClassRemoteControlV2Theme.ReadoutWell, ClassRemoteControlV2Theme.EngravedDim),
                TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter Or TextFormatFlags.SingleLine Or TextFormatFlags.NoPadding)
        End Using
    End Sub

End Class
End Namespace
