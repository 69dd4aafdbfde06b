Imports System.ComponentModel

Namespace CW1
''' <summary>
''' A seven-segment readout in a dark well, right-aligned. A digit is 0.58 of the digit height wide
''' and followed by a gap of 0.14 of it; a dot takes 0.35 of a digit plus the gap. Unlit segments
''' stay faintly visible, as on a real display.
''' </summary>
Public Class ClassRemoteControlV2SegmentDisplay
    Inherits Control

    ''' <summary>Segments a to g (top, upper right, lower right, bottom, lower left, upper left, middle) per character.</summary>
    Private Shared ReadOnly SegmentMap As New Dictionary(Of Char, String) From {
        {"0"c, "abcdef"}, {"1"c, "bc"}, {"2"c, "abdeg"}, {"3"c, "abcdg"}, {"4"c, "bcfg"},
        {"5"c, "acdfg"}, {"6"c, "acdefg"}, {"7"c, "abc"}, {"8"c, "abcdefg"}, {"9"c, "abcdfg"},
        {"-"c, "g"}, {"—"c, "g"}, {"_"c, "d"}, {"A"c, "abcefg"}, {"b"c, "cdefg"}, {"C"c, "adef"},
        {"d"c, "bcdeg"}, {"E"c, "adefg"}, {"F"c, "aefg"}, {"H"c, "bcefg"}, {"L"c, "def"},
        {"n"c, "ceg"}, {"o"c, "cdeg"}, {"P"c, "abefg"}, {"r"c, "eg"}, {"S"c, "acdfg"},
        {"t"c, "defg"}, {"U"c, "bcdef"}, {" "c, ""}}

    Public Sub New()
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint Or
                 ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw, True)
        BackColor = ClassRemoteControlV2Theme.ReadoutWell
        ForeColor = ClassRemoteControlV2Theme.DigitActive
        Size = New Size(120, 40)
        TabStop = False
    End Sub

    Private _displayText As String = ""

    Public Property DisplayText As String
        Get
            Return _displayText
        End Get
        Set(value As String)
            value = If(value, "")
            If value = _displayText Then Return
            _displayText = value
            Invalidate()
        End Set
    End Property

    Private _digitPadding As Integer = 6

    ''' <summary>Space between the well's edge and the digits, on every side.</summary>
    <DefaultValue(6)>
    Public Property DigitPadding As Integer
        Get
            Return _digitPadding
        End Get
        Set(value As Integer)
            _digitPadding = Math.Max(0, value)
            Invalidate()
        End Set
    End Property

    <DefaultValue(False)>
    Public Property DimWhenDisabled As Boolean

    Protected Overrides Sub OnEnabledChanged(e As EventArgs)
        MyBase.OnEnabledChanged(e)
        Invalidate()
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim g = e.Graphics
        g.Clear(BackColor)
        Using edge As New Pen(ClassRemoteControlV2Theme.ReadoutWellEdge)
            g.DrawRectangle(edge, 0, 0, Width - 1, Height - 1)
        End Using
        Dim digitHeight = Height - _digitPadding * 2
        If digitHeight < 6 Then Return
        Dim digitWidth = CInt(digitHeight * 0.58)
        Dim gap = CInt(digitHeight * 0.14)
        Dim dotWidth = CInt(digitWidth * 0.35)
        Dim textWidth = 0
        For Each ch In _displayText
            textWidth += If(ch = "."c, dotWidth, digitWidth) + gap
        Next
        Dim x = Width - _digitPadding - (textWidth - gap)
        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        Using lit As New SolidBrush(ForeColor), unlit As New SolidBrush(Color.FromArgb(22, ForeColor))
            For Each ch In _displayText
                If ch = "."c Then
                    Dim d = Math.Max(2, CInt(digitWidth * 0.2))
                    g.FillEllipse(lit, x + (dotWidth - d) \ 2, _digitPadding + digitHeight - d, d, d)
                    x += dotWidth + gap
                    Continue For
                End If
                Dim segments As String = Nothing
                If Not SegmentMap.TryGetValue(ch, segments) Then SegmentMap.TryGetValue(Char.ToUpperInvariant(ch), segments)
                DrawDigit(g, New Rectangle(x, _digitPadding, digitWidth, digitHeight), If(segments, ""), lit, unlit)
                x += digitWidth + gap
            Next
        End Using
        ClassRemoteControlV2DisabledVeil.PaintIfDisabled(Me, g, DimWhenDisabled)
    End Sub

    Private Shared Sub DrawDigit(g As Graphics, cell As Rectangle, segments As String, lit As Brush, unlit As Brush)
        Dim t As Single = Math.Max(2.0F, cell.Width * 0.18F)
        Dim l As Single = cell.Left, r As Single = cell.Right, top As Single = cell.Top
        Dim mid As Single = cell.Top + cell.Height / 2.0F, bottom As Single = cell.Bottom
        For Each s In "abcdefg"
            Dim poly As PointF()
            Select Case s
                Case "a"c : poly = Horizontal(l, r, top + t / 2, t)
                Case "g"c : poly = Horizontal(l, r, mid, t)
                Case "d"c : poly = Horizontal(l, r, bottom - t / 2, t)
                Case "b"c : poly = Vertical(r - t / 2, top, mid, t)
                Case "c"c : poly = Vertical(r - t / 2, mid, bottom, t)
                Case "f"c : poly = Vertical(l + t / 2, top, mid, t)
                Case Else : poly = Vertical(l + t / 2, mid, bottom, t)
            End Select
            g.FillPolygon(If(segments.Contains(s), lit, unlit), poly)
        Next
    End Sub

    ''' <summary>A horizontal bar with pointed ends, centred on <paramref name="y"/>, clear of the corners.</summary>
    Private Shared Function Horizontal(l As Single, r As Single, y As Single, t As Single) As PointF()
        Dim h = t / 2
        Return {New PointF(l + h + 1, y), New PointF(l + t + 1, y - h), New PointF(r - t - 1, y - h),
                New PointF(r - h - 1, y), New PointF(r - t - 1, y + h), New PointF(l + t + 1, y + h)}
    End Function

    ''' <summary>A vertical bar with pointed ends, centred on <paramref name="x"/>, from <paramref name="y1"/> to <paramref name="y2"/>.</summary>
    Private Shared Function Vertical(x As Single, y1 As Single, y2 As Single, t As Single) As PointF()
        Dim h = t / 2
        Return {New PointF(x, y1 + h + 1), New PointF(x + h, y1 + t + 1), New PointF(x + h, y2 - t - 1),
                New PointF(x, y2 - h - 1), New PointF(x - h, y2 - t - 1), New PointF(x - h, y1 + t + 1)}
    End Function

End Class
End Namespace
