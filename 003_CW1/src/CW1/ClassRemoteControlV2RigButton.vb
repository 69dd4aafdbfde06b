Imports System.ComponentModel

Namespace CW1
''' <summary>
''' The console push button: a rounded face with a bold caption, an optional small sub-caption
''' under it and a status LED at the left edge. <see cref="IsActive"/> lights the LED,
''' <see cref="IsPending"/> shows the button pushed in while a command waits for the rig's answer.
''' Arrows in the caption can be drawn larger than the letters (<see cref="ArrowFontSize"/>).
''' </summary>
Public Class ClassRemoteControlV2RigButton
    Inherits Button

    Private Const Radius As Integer = 4
    ''' <summary>The LED sits left of x 10, so a centred caption starting at 11 px clears it.</summary>
    Private Const LedLeft As Integer = 4
    Private Const LedSize As Integer = 6
    ''' <summary>Empty columns between an arrow and the letters beside it.</summary>
    Private Const ArrowGap As Integer = 3

    Private _hover As Boolean
    Private _pressed As Boolean

    Public Sub New()
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint Or
                 ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw Or
                 ControlStyles.SupportsTransparentBackColor, True)
        BackColor = Color.Transparent
        FlatStyle = FlatStyle.Flat
        Size = New Size(100, 36)
        Cursor = Cursors.Hand
        If Not ClassDesignerHelper.IsInDesignerHost() Then
            AddHandler ClassRemoteControlV2Theme.ThemeChanged, AddressOf OnThemeChanged
        End If
    End Sub

    ''' <summary>The caption is the button's Text, so accessibility and Text readers see it too.</summary>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property Caption As String
        Get
            Return Text
        End Get
        Set(value As String)
            Text = If(value, "")
        End Set
    End Property

    Private _subCaption As String = ""

    Public Property SubCaption As String
        Get
            Return _subCaption
        End Get
        Set(value As String)
            _subCaption = If(value, "")
            Invalidate()
        End Set
    End Property

    Private _captionFontSize As Single = 9.0F

    ''' <summary>Caption size in points (bold Segoe UI).</summary>
    <DefaultValue(9.0F)>
    Public Property CaptionFontSize As Single
        Get
            Return _captionFontSize
        End Get
        Set(value As Single)
            _captionFontSize = If(value > 0, value, 9.0F)
            Invalidate()
        End Set
    End Property

    Private _arrowFontSize As Single

    ''' <summary>0 draws arrows like the letters; above 0 arrows are drawn at this size in points.</summary>
    <DefaultValue(0.0F)>
    Public Property ArrowFontSize As Single
        Get
            Return _arrowFontSize
        End Get
        Set(value As Single)
            _arrowFontSize = Math.Max(0.0F, value)
            Invalidate()
        End Set
    End Property

    Private _isActive As Boolean

    <DefaultValue(False)>
    Public Property IsActive As Boolean
        Get
            Return _isActive
        End Get
        Set(value As Boolean)
            If _isActive = value Then Return
            _isActive = value
            Invalidate()
        End Set
    End Property

    Private _isPending As Boolean

    ''' <summary>Pushed in and outlined while a command waits for confirmation.</summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property IsPending As Boolean
        Get
            Return _isPending
        End Get
        Set(value As Boolean)
            If _isPending = value Then Return
            _isPending = value
            Invalidate()
        End Set
    End Property

    Private _showActiveLed As Boolean = True

    <DefaultValue(True)>
    Public Property ShowActiveLed As Boolean
        Get
            Return _showActiveLed
        End Get
        Set(value As Boolean)
            _showActiveLed = value
            Invalidate()
        End Set
    End Property

    Private _ledColor As Color = ClassRemoteControlV2Theme.LedGreenOn

    Public Property LedColor As Color
        Get
            Return _ledColor
        End Get
        Set(value As Color)
            _ledColor = value
            Invalidate()
        End Set
    End Property

    Private _faceColor As Color = Color.Empty

    ''' <summary>Empty uses the theme's control face.</summary>
    Public Property FaceColor As Color
        Get
            Return _faceColor
        End Get
        Set(value As Color)
            _faceColor = value
            Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' Splits a caption into runs of arrows (Unicode arrows block) and runs of everything else,
    ''' in order: "A→B" gives ("A", False), ("→", True), ("B", False).
    ''' </summary>
    Public Shared Function SplitArrowRuns(caption As String) As List(Of (String, Boolean))
        Dim runs As New List(Of (String, Boolean))
        If String.IsNullOrEmpty(caption) Then Return runs
        Dim current As New Text.StringBuilder()
        Dim currentIsArrow As Boolean = IsArrow(caption(0))
        For Each ch In caption
            If IsArrow(ch) <> currentIsArrow Then
                runs.Add((current.ToString(), currentIsArrow))
                current.Clear()
                currentIsArrow = Not currentIsArrow
            End If
            current.Append(ch)
        Next
        runs.Add((current.ToString(), currentIsArrow))
        Return runs
    End Function

    Private Shared Function IsArrow(ch As Char) As Boolean
        Return AscW(ch) >= &H2190 AndAlso AscW(ch) <= &H21FF
    End Function

    Protected ReadOnly Property IsHovered As Boolean
        Get
            Return _hover
        End Get
    End Property

    Protected ReadOnly Property IsPressed As Boolean
        Get
            Return _pressed
        End Get
    End Property

    Protected Overrides Sub OnMouseEnter(e As EventArgs)
        MyBase.OnMouseEnter(e)
        _hover = True
        Invalidate()
    End Sub

    Protected Overrides Sub OnMouseLeave(e As EventArgs)
        MyBase.OnMouseLeave(e)
        _hover = False
        _pressed = False
        Invalidate()
    End Sub

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        If e.Button = MouseButtons.Left Then
            _pressed = True
            Invalidate()
        End If
    End Sub

    Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
        MyBase.OnMouseUp(e)
        _pressed = False
        Invalidate()
    End Sub

    Protected Overrides Sub OnTextChanged(e As EventArgs)
        MyBase.OnTextChanged(e)
        Invalidate()
    End Sub

    Protected Overrides Sub OnEnabledChanged(e As EventArgs)
        MyBase.OnEnabledChanged(e)
        Invalidate()
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim g As Graphics = e.Graphics
        Dim parentColour As Color = If(Parent IsNot Nothing, Parent.BackColor, ClassRemoteControlV2Theme.PanelBase)
        If parentColour.A < 255 Then parentColour = ClassRemoteControlV2Theme.PanelBase
        g.Clear(parentColour)
        If Width < 6 OrElse Height < 6 Then Return
        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias

        Dim pushed As Boolean = (_pressed OrElse _isPending) AndAlso Enabled
        Dim face As Color = If(_faceColor.IsEmpty, ClassRemoteControlV2Theme.SurfaceControl, _faceColor)
        If Not Enabled Then
            face = ClassRemoteControlV2Theme.Surface
        ElseIf pushed Then
            face = ControlPaint.Dark(face, 0.05F)
        ElseIf _hover Then
            face = ClassRemoteControlV2Theme.SurfaceControlHover
        End If

        ' One pixel in from every edge, so the border stroke stays inside the client area.
        Dim rect As New Rectangle(1, 1, Width - 3, Height - 3)
        Using path = RoundedPath(rect, Radius)
            Using brush As New SolidBrush(face)
                g.FillPath(brush, path)
            End Using
            Dim border As Color = If(_isPending AndAlso Enabled, ClassRemoteControlV2Theme.AccentColor,
                                  If(Focused AndAlso ShowFocusCues, ClassRemoteControlV2Theme.DigitActive, ClassRemoteControlV2Theme.SurfaceControlBorder))
            Using pen As New Pen(border, 1.0F)
                g.DrawPath(pen, path)
            End Using
        End Using

        If _showActiveLed Then DrawLed(g)

        Dim textColour As Color = If(Enabled, If(_isActive, ClassRemoteControlV2Theme.TextStrong, ClassRemoteControlV2Theme.ButtonFaceText), ClassRemoteControlV2Theme.TextDisabled)
        Dim offset As Integer = If(pushed, 1, 0)
        Using captionFont As New Font("Segoe UI", _captionFontSize, FontStyle.Bold, GraphicsUnit.Point)
            Dim captionHeight As Integer = CInt(Math.Ceiling(captionFont.GetHeight(g)))
            Dim subHeight As Integer = 0
            Dim subFont As Font = Nothing
            If _subCaption.Length > 0 Then
                subFont = New Font("Segoe UI", 7.0F, FontStyle.Regular, GraphicsUnit.Point)
                subHeight = CInt(Math.Ceiling(subFont.GetHeight(g)))
            End If
            ' Centres the capitals rather than the line box, whose leading and descent sit below
            ' them (a caption of arrows only centres the arrows); measured once per font.
            Dim runs = SplitArrowRuns(Text)
            Dim caps = InkBounds(If(runs.Count = 1 AndAlso runs(0).Item2, Text, "H"), captionFont, Color.Black, Color.White)
            Dim capsCentre As Single = If(caps.Height > 0, (caps.Top + caps.Bottom) / 2.0F, captionHeight / 2.0F)
            Dim top As Integer = (Height - captionHeight - subHeight) \ 2 + CInt(captionHeight / 2.0F - capsCentre) + offset
            g.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAliasGridFit
            If _arrowFontSize > 0 AndAlso runs.Any(Function(r) r.Item2) AndAlso runs.Count > 1 Then
                DrawArrowCaption(g, runs, captionFont, face, textColour, top, offset)
            Else
                ' DrawString in both branches, so letters sit at the same height with and without
                ' large arrows.
                Using brush As New SolidBrush(textColour),
                      centred As New StringFormat With {.Alignment = StringAlignment.Center, .FormatFlags = StringFormatFlags.NoWrap}
                    g.DrawString(Text, captionFont, brush, New RectangleF(offset, top, Width, captionHeight), centred)
                End Using
            End If
            If subFont IsNot Nothing Then
                TextRenderer.DrawText(g, _subCaption, subFont, New Rectangle(offset, top + captionHeight, Width, subHeight),
                    If(Enabled, ClassRemoteControlV2Theme.EngravedLight, ClassRemoteControlV2Theme.TextDisabled),
                    TextFormatFlags.HorizontalCenter Or TextFormatFlags.Top Or TextFormatFlags.SingleLine Or TextFormatFlags.NoPadding)
                subFont.Dispose()
            End If
        End Using
    End Sub

    Private Sub DrawLed(g As Graphics)
        Dim ledRect As New Rectangle(LedLeft, (Height - LedSize) \ 2, LedSize, LedSize)
        ' Unlit, the LED keeps a trace of its colour so the operator sees which state it shows.
        Dim fill As Color = If(_isActive AndAlso Enabled, _ledColor, BlendColour(_ledColor, ClassRemoteControlV2Theme.ReadoutWell, 0.75))
        Using brush As New SolidBrush(fill)
            g.FillEllipse(brush, ledRect)
        End Using
    End Sub

    ''' <summary>
    ''' Lays the runs out by their ink: letters keep the height of the plain caption, every arrow
    ''' is centred on the letters' ink, the gaps between runs are equal and the whole is centred.
    ''' </summary>
    Private Sub DrawArrowCaption(g As Graphics, runs As List(Of (String, Boolean)), captionFont As Font,
                                 face As Color, textColour As Color, letterTop As Integer, offset As Integer)
        Using arrowFont As New Font("Segoe UI", _arrowFontSize, FontStyle.Bold, GraphicsUnit.Point)
            Dim inks = runs.Select(Function(r) InkBounds(r.Item1, If(r.Item2, arrowFont, captionFont), face, textColour)).ToList()
            ' The letters' ink middle, measured in the letter font at its draw origin.
            Dim letterInk = inks.Where(Function(b, i) Not runs(i).Item2 AndAlso b.Height > 0).ToList()
            Dim letterMiddle2 As Integer = If(letterInk.Count > 0,
                letterInk.Min(Function(b) b.Top) + letterInk.Max(Function(b) b.Bottom), 0)
            Dim total As Integer = inks.Sum(Function(b) b.Width) + ArrowGap * (inks.Count - 1)
            Dim x As Integer = (Width - total) \ 2 + offset
            For i = 0 To runs.Count - 1
                Dim ink = inks(i)
                Dim y As Integer
                If runs(i).Item2 Then
                    ' Twice the middles are compared, so rounding happens once.
                    y = letterTop + (letterMiddle2 - (ink.Top + ink.Bottom)) \ 2
                Else
                    y = letterTop
                End If
                Using brush As New SolidBrush(textColour)
                    g.DrawString(runs(i).Item1, If(runs(i).Item2, arrowFont, captionFont), brush, x - ink.Left, y)
                End Using
                x += ink.Width + ArrowGap
            Next
        End Using
    End Sub

    ''' <summary>
    ''' The ink box of <paramref name="text"/> drawn at (0,0): pixels brighter than the midpoint
    ''' between face and text colour, the same rule a reader of the rendered button uses. Measured
    ''' once per text, font and colours.
    ''' </summary>
    Private Shared Function InkBounds(text As String, font As Font, face As Color, textColour As Color) As Rectangle
        Dim key = String.Join("|", text, font.Name, font.SizeInPoints, CInt(font.Style), face.ToArgb(), textColour.ToArgb())
        Dim cached As Rectangle
        SyncLock InkCache
            If InkCache.TryGetValue(key, cached) Then Return cached
        End SyncLock
        cached = MeasureInk(text, font, face, textColour)
        SyncLock InkCache
            InkCache(key) = cached
        End SyncLock
        Return cached
    End Function

    Private Shared ReadOnly InkCache As New Dictionary(Of String, Rectangle)

    Private Shared Function MeasureInk(text As String, font As Font, face As Color, textColour As Color) As Rectangle
        Using bmp As New Bitmap(CInt(font.Size * 4 * Math.Max(1, text.Length)) + 8, CInt(font.Size * 3) + 8)
            Using g = Graphics.FromImage(bmp)
                g.Clear(face)
                g.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAliasGridFit
                Using brush As New SolidBrush(textColour)
                    g.DrawString(text, font, brush, 0, 0)
                End Using
            End Using
            Dim threshold = (face.GetBrightness() + textColour.GetBrightness()) / 2.0F
            Dim left = Integer.MaxValue, top = Integer.MaxValue, right = -1, bottom = -1
            For y = 0 To bmp.Height - 1
                For x = 0 To bmp.Width - 1
                    If bmp.GetPixel(x, y).GetBrightness() > threshold Then
                        left = Math.Min(left, x) : right = Math.Max(right, x)
                        top = Math.Min(top, y) : bottom = Math.Max(bottom, y)
                    End If
                Next
            Next
            If right < 0 Then Return Rectangle.Empty
            Return Rectangle.FromLTRB(left, top, right + 1, bottom + 1)
        End Using
    End Function

    Friend Shared Function BlendColour(a As Color, b As Color, amount As Double) As Color
        Return Color.FromArgb(CInt(a.R + (b.R - CInt(a.R)) * amount), CInt(a.G + (b.G - CInt(a.G)) * amount), CInt(a.B + (b.B - CInt(a.B)) * amount))
    End Function

    Friend Shared Function RoundedPath(rect As Rectangle, radius As Integer) As Drawing2D.GraphicsPath
        Dim path As New Drawing2D.GraphicsPath()
        Dim d As Integer = radius * 2
        path.AddArc(rect.X, rect.Y, d, d, 180.0F, 90.0F)
        path.AddArc(rect.Right - d, rect.Y, d, d, 270.0F, 90.0F)
        path.AddArc(rect.Right - d, rect.Bottom - d, d, d, 0.0F, 90.0F)
        path.AddArc(rect.X, rect.Bottom - d, d, d, 90.0F, 90.0F)
        path.CloseFigure()
        Return path
    End Function

    Private Sub OnThemeChanged()
        ClassRemoteControlV2Theme.Repaint(Me)
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then RemoveHandler ClassRemoteControlV2Theme.ThemeChanged, AddressOf OnThemeChanged
        MyBase.Dispose(disposing)
    End Sub

End Class
End Namespace
