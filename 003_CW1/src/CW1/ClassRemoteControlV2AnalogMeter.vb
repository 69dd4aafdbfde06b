Imports System.ComponentModel

Namespace CW1
''' <summary>
''' A moving-coil meter face: a 120 degree scale (S1 to S9, then +20 to +60 dB), a red zone from
''' <see cref="RedZoneStart"/> to full scale, the <see cref="Title"/> and a needle. Readings are
''' 0 to 1 of full scale. The needle follows at once, or, after
''' <see cref="EnableSlowRelease"/>, rises by a share of the distance each frame and falls at a
''' fixed rate, like a real meter's ballistics.
''' </summary>
Public Class ClassRemoteControlV2AnalogMeter
    Inherits Control

    ''' <summary>Animation frame, about 30 per second.</summary>
    Private Const FrameMs As Integer = 33
    Private Const FaceInset As Integer = 6
    ''' <summary>The scale runs from 150 degrees (left) to 30 degrees (right).</summary>
    Private Const ScaleStartDeg As Double = 150.0
    Private Const ScaleSweepDeg As Double = 120.0

    Private Shared ReadOnly ScaleLabels As (Double, String)() = {
        (0.0, "1"), (0.208, "3"), (0.417, "5"), (0.625, "7"), (0.833, "9"), (0.917, "+20"), (1.0, "+40")}

    Private ReadOnly _animTimer As New Timer() With {.Interval = FrameMs}
    Private _targetValue As Double
    Private _displayValue As Double
    Private _slowRelease As Boolean
    ''' <summary>Full-scale fall per frame in slow-release mode.</summary>
    Private _fallPerFrame As Double
    ''' <summary>Share of the remaining distance the needle rises per frame in slow-release mode.</summary>
    Private _riseShare As Double

    Public Sub New()
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint Or
                 ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw Or
                 ControlStyles.SupportsTransparentBackColor, True)
        BackColor = Color.Transparent
        Size = New Size(200, 120)
        TabStop = False
        AddHandler _animTimer.Tick, AddressOf OnAnimTick
    End Sub

    Private _title As String = ""

    Public Property Title As String
        Get
            Return _title
        End Get
        Set(value As String)
            _title = If(value, "")
            Invalidate()
        End Set
    End Property

    Private _redZoneStart As Double = 0.833

    ''' <summary>Where the red arc begins, 0 to 1 of full scale.</summary>
    Public Property RedZoneStart As Double
        Get
            Return _redZoneStart
        End Get
        Set(value As Double)
            _redZoneStart = Math.Max(0.0, Math.Min(1.0, value))
            Invalidate()
        End Set
    End Property

    <DefaultValue(False)>
    Public Property DimWhenDisabled As Boolean

    ''' <summary>
    ''' Meter ballistics: the needle falls from full scale to zero in
    ''' <paramref name="fullScaleFallSeconds"/> and rises by <paramref name="riseShare"/> of the
    ''' remaining distance every frame.
    ''' </summary>
    Public Sub EnableSlowRelease(fullScaleFallSeconds As Double, riseShare As Double)
        _slowRelease = True
        _fallPerFrame = FrameMs / 1000.0 / Math.Max(0.001, fullScaleFallSeconds)
        _riseShare = Math.Max(0.0, Math.Min(1.0, riseShare))
    End Sub

    ''' <summary>A new reading, 0 to 1 of full scale.</summary>
    Public Sub SetValue(value As Double)
        _targetValue = Math.Max(0.0, Math.Min(1.0, value))
        If Not _slowRelease Then
            _displayValue = _targetValue
            Invalidate()
        ElseIf _displayValue <> _targetValue AndAlso Not _animTimer.Enabled Then
            _animTimer.Start()
        End If
    End Sub

    Private Sub OnAnimTick(sender As Object, e As EventArgs)
        If _targetValue > _displayValue Then
            _displayValue += (_targetValue - _displayValue) * _riseShare
        Else
            _displayValue = Math.Max(_targetValue, _displayValue - _fallPerFrame)
        End If
        If _displayValue = _targetValue Then _animTimer.Stop()
        Invalidate()
    End Sub

    Protected Overrides Sub OnEnabledChanged(e As EventArgs)
        MyBase.OnEnabledChanged(e)
        Invalidate()
    End Sub

    Private Shared Function PointOnArc(cx As Double, cy As Double, r As Double, fraction As Double) As PointF
        Dim a = (ScaleStartDeg - ScaleSweepDeg * fraction) * Math.PI / 180.0
        Return New PointF(CSng(cx + r * Math.Cos(a)), CSng(cy - r * Math.Sin(a)))
    End Function

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim g = e.Graphics
        ClassRemoteControlV2CheckBox.PaintBackground(Me, g)
        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        ' The face is inset 6 px and 1 px smaller, so a 200x120 meter gives (6,6) 187x107.
        Dim face As New Rectangle(FaceInset, FaceInset, Width - 2 * FaceInset - 1, Height - 2 * FaceInset - 1)
        If face.Width < 40 OrElse face.Height < 30 Then Return
        Using path = ClassRemoteControlV2RigButton.RoundedPath(face, 6),
              well As New SolidBrush(ClassRemoteControlV2Theme.ReadoutWell),
              edge As New Pen(ClassRemoteControlV2Theme.ReadoutWellEdge)
            g.FillPath(well, path)
            g.DrawPath(edge, path)
        End Using
        Dim cx As Double = face.X + face.Width / 2.0
        Dim radius As Double = Math.Min(face.Width * 0.5 - 10, face.Height - 20)
        Dim cy As Double = face.Bottom - 10

        Using scalePen As New Pen(ClassRemoteControlV2Theme.EngravedLight, 1.5F),
              redPen As New Pen(ClassRemoteControlV2Theme.LedRedOn, 3.0F)
            Dim box As New RectangleF(CSng(cx - radius), CSng(cy - radius), CSng(radius * 2), CSng(radius * 2))
            ' GDI+ angles run clockwise from 3 o'clock, so the 150..30 degree arc starts at -150.
            g.DrawArc(scalePen, box, CSng(-ScaleStartDeg), CSng(ScaleSweepDeg * _redZoneStart))
            g.DrawArc(redPen, box, CSng(-ScaleStartDeg + ScaleSweepDeg * _redZoneStart), CSng(ScaleSweepDeg * (1 - _redZoneStart)))
            Using labelFont As New Font("Segoe UI", 6.5F, FontStyle.Regular, GraphicsUnit.Point),
                  labelBrush As New SolidBrush(ClassRemoteControlV2Theme.EngravedLight),
                  centred As New StringFormat With {.Alignment = StringAlignment.Center, .LineAlignment = StringAlignment.Center}
                For Each mark In ScaleLabels
                    g.DrawLine(If(mark.Item1 > _redZoneStart, redPen, scalePen), PointOnArc(cx, cy, radius, mark.Item1), PointOnArc(cx, cy, radius - 6, mark.Item1))
                    g.DrawString(mark.Item2, labelFont, labelBrush, PointOnArc(cx, cy, radius - 14, mark.Item1), centred)
                Next
            End Using
        End Using
        Using titleFont As New Font("Segoe UI", 7.25F, FontStyle.Bold, GraphicsUnit.Point),
              titleBrush As New SolidBrush(ClassRemoteControlV2Theme.EngravedDim),
              centred As New StringFormat With {.Alignment = StringAlignment.Center}
            g.DrawString(_title, titleFont, titleBrush, CSng(cx), CSng(cy - radius * 0.55), centred)
        End Using
        Using needle As New Pen(ClassRemoteControlV2Theme.DigitActive, 2.0F),
              pivot As New SolidBrush(ClassRemoteControlV2Theme.SurfaceControlBorder)
            g.DrawLine(needle, New PointF(CSng(cx), CSng(cy)), PointOnArc(cx, cy, radius - 2, _displayValue))
            g.FillEllipse(pivot, CSng(cx - 4), CSng(cy - 4), 8, 8)
        End Using
        ClassRemoteControlV2DisabledVeil.PaintIfDisabled(Me, g, DimWhenDisabled)
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then _animTimer.Dispose()
        MyBase.Dispose(disposing)
    End Sub

End Class
End Namespace
