Namespace CW1
''' <summary>
''' The rotator's compass rose: N, E, S and W with 30 degree ticks, the antenna's bearing as a
''' solid needle and, while the rotator is steered, the <see cref="TargetAzimuth"/> as a dashed
''' one.
''' </summary>
Public Class ClassRotatorCompassControl
    Inherits Control

    Public Sub New()
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint Or
                 ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw Or
                 ControlStyles.SupportsTransparentBackColor, True)
        BackColor = Color.Transparent
        Size = New Size(220, 220)
        TabStop = False
    End Sub

    Private _azimuth As Double

    ''' <summary>The antenna's bearing in degrees, clockwise from north.</summary>
    Public Property Azimuth As Double
        Get
            Return _azimuth
        End Get
        Set(value As Double)
            _azimuth = value
            Invalidate()
        End Set
    End Property

    Private _targetAzimuth As Double?

    ''' <summary>The bearing being steered to; Nothing hides the target needle.</summary>
    Public Property TargetAzimuth As Double?
        Get
            Return _targetAzimuth
        End Get
        Set(value As Double?)
            _targetAzimuth = value
            Invalidate()
        End Set
    End Property

    Private Shared Function OnRose(cx As Single, cy As Single, r As Single, degrees As Double) As PointF
        Dim a = (degrees - 90.0) * Math.PI / 180.0
        Return New PointF(CSng(cx + r * Math.Cos(a)), CSng(cy + r * Math.Sin(a)))
    End Function

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim g = e.Graphics
        ClassRemoteControlV2CheckBox.PaintBackground(Me, g)
        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        Dim d = Math.Min(Width, Height) - 2
        If d < 40 Then Return
        Dim cx As Single = Width / 2.0F, cy As Single = Height / 2.0F, r As Single = d / 2.0F
        Using well As New SolidBrush(ClassRemoteControlV2Theme.ReadoutWell),
              edge As New Pen(ClassRemoteControlV2Theme.ReadoutWellEdge, 1.5F),
              tick As New Pen(ClassRemoteControlV2Theme.EngravedDim)
            g.FillEllipse(well, cx - r, cy - r, r * 2, r * 2)
            g.DrawEllipse(edge, cx - r, cy - r, r * 2, r * 2)
            For deg = 0 To 330 Step 30
                g.DrawLine(tick, OnRose(cx, cy, r - 2, deg), OnRose(cx, cy, r - If(deg Mod 90 = 0, 10, 6), deg))
            Next
        End Using
        Using letters As New Font("Segoe UI", 9.0F, FontStyle.Bold, GraphicsUnit.Point),
              ink As New SolidBrush(ClassRemoteControlV2Theme.EngravedLight),
              centred As New StringFormat With {.Alignment = StringAlignment.Center, .LineAlignment = StringAlignment.Center}
            For Each cardinal In {(0, "N"), (90, "E"), (180, "S"), (270, "W")}
                g.DrawString(cardinal.Item2, letters, ink, OnRose(cx, cy, r - 20, cardinal.Item1), centred)
            Next
        End Using
        If _targetAzimuth.HasValue Then
            Using target As New Pen(ClassRemoteControlV2Theme.DigitActiveB, 2.0F) With {.DashStyle = Drawing2D.DashStyle.Dash}
                g.DrawLine(target, New PointF(cx, cy), OnRose(cx, cy, r - 12, _targetAzimuth.Value))
            End Using
        End If
        Using needle As New Pen(ClassRemoteControlV2Theme.DigitActive, 3.0F) With {.EndCap = Drawing2D.LineCap.ArrowAnchor},
              hub As New SolidBrush(ClassRemoteControlV2Theme.SurfaceControlBorder)
            g.DrawLine(needle, New PointF(cx, cy), OnRose(cx, cy, r - 12, _azimuth))
            g.FillEllipse(hub, cx - 5, cy - 5, 10, 10)
        End Using
    End Sub

End Class
End Namespace
