Imports System.Drawing.Drawing2D

Namespace CW1
''' <summary>
''' Label that draws a Morse pattern after its text; the pattern survives only text changes made
''' through SetTextWithPattern.
''' </summary>
Public Class ClassMorsePatternLabel
    Inherits Label

    Private _pattern As String = ""
    Private _settingText As Boolean

    <ComponentModel.Browsable(False)>
    <ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property MorsePattern As String
        Get
            Return _pattern
        End Get
    End Property

    Public Sub SetTextWithPattern(text As String, pattern As String)
        ' Tells OnTextChanged that this change belongs with the new pattern, so it must not clear
        ' it.
        _settingText = True
        Try
            _pattern = If(pattern, "")
            ' If the new text is the same as the current, force a change event so
            ' OnTextChanged fires (which we silently swallow) and then assign the
            ' real text so a single change event surfaces for upstream subscribers.
            If String.Equals(Me.Text, text, StringComparison.Ordinal) Then Me.Text = ""
            Me.Text = text
        Finally
            ' Reset in Finally so a throwing Text setter cannot leave later changes unable to
            ' clear the pattern.
            _settingText = False
        End Try
        Invalidate()
    End Sub

    Protected Overrides Sub OnTextChanged(e As EventArgs)
        ' Any other Text assignment drops the pattern so it never shows beside unrelated text.
        If Not _settingText Then _pattern = ""
        MyBase.OnTextChanged(e)
    End Sub

    Public Overrides Function GetPreferredSize(proposedSize As Size) As Size
        Dim s = MyBase.GetPreferredSize(proposedSize)
        If _pattern.Length = 0 Then Return s
        Dim unit = ClassMorsePatternPainter.UnitForFont(Font)
        ' Two units of spacing plus the pattern, rounded up; unit 5 and ".-" give 10 + 25 = 35
        ' extra pixels.
        s.Width += (unit * 2) + CInt(Math.Ceiling(ClassMorsePatternPainter.PatternWidth(_pattern, unit)))
        Return s
    End Function

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        If _pattern.Length = 0 Then Return

        Dim unit = ClassMorsePatternPainter.UnitForFont(Font)

        ' Pattern begins just past the rendered text.
        Dim textW = MyBase.GetPreferredSize(Size.Empty).Width - Padding.Right

        ' Honour the control's vertical TextAlign (defaults to TopLeft) and use
        ' the font's line height so the dots sit on the first text line.
        Dim topY As Single =
            If(TextAlign = ContentAlignment.MiddleLeft OrElse
               TextAlign = ContentAlignment.MiddleCenter OrElse
               TextAlign = ContentAlignment.MiddleRight,
               (ClientSize.Height - Font.Height) / 2.0F, Padding.Top)

        Using brush As New SolidBrush(If(Enabled, ForeColor, SystemColors.GrayText))
            ' Uses the same two-unit gap as GetPreferredSize, so the reserved width fits the drawn
            ' pattern.
            ClassMorsePatternPainter.Draw(e.Graphics, _pattern, textW + unit * 2,
                                          topY + Font.Height * 0.55F, unit, brush)
        End Using
    End Sub


End Class

' Draws a Morse pattern string ('.' / '-', gaps implicit) as rounded marks.
' Shared by everywhere a pattern needs rendering.
Public NotInheritable Class ClassMorsePatternPainter
    ''' <summary>
    ''' A dot and each gap are one unit wide, a dash three; every mark is one unit tall.
    ''' </summary>
    Public Const DashUnits As Integer = 3
    Public Const GapUnits As Integer = 1

    Private Sub New()
    End Sub

    Public Shared Function PatternUnits(pattern As String) As Integer
        If String.IsNullOrEmpty(pattern) Then Return 0
        Dim u = 0
        For Each c In pattern
            ' Any character other than '-' counts as a dot.
            u += If(c = "-"c, DashUnits, 1) + GapUnits
        Next
        ' The last mark has no trailing gap; "-.-" gives 4 + 2 + 4 - 1 = 9 units.
        Return u - GapUnits
    End Function

    Public Shared Function PatternWidth(pattern As String, unit As Single) As Single
        Return PatternUnits(pattern) * unit
    End Function

    Public Shared Function UnitForFont(font As Font) As Integer
        ' A Nothing font falls back to a 5-pixel unit.
        If font Is Nothing Then Return 5
        ' Unit is 28% of the line height, never below 3 pixels; height 15 gives 4.2, rounded to 4.
        Return Math.Max(3, CInt(Math.Round(font.Height * 0.28, MidpointRounding.AwayFromZero)))
    End Function

    ' Draws pattern starting at x, vertically centred on centreY. Returns the
    ' x just past the last mark.
    Public Shared Function Draw(g As Graphics, pattern As String, x As Single,
                                centreY As Single, unit As Single,
                                brush As Brush) As Single
        ' Every index gets the same brush, and the caller keeps ownership of it.
        Return Draw(g, pattern, x, centreY, unit, Function(index As Integer) brush)
    End Function

    ' Variant that resolves a brush per element index, so different marks can
    ' be drawn in different colours.
    Public Shared Function Draw(g As Graphics, pattern As String, x As Single,
                                centreY As Single, unit As Single,
                                brushFor As Func(Of Integer, Brush)) As Single
        ' Nothing is drawn and x comes back unchanged for an empty pattern or a non-positive unit.
        If String.IsNullOrEmpty(pattern) OrElse unit <= 0! Then Return x
        ' The caller's smoothing mode is restored in Finally, even if drawing throws.
        Dim smoothing = g.SmoothingMode
        g.SmoothingMode = SmoothingMode.AntiAlias
        Try
            Dim top = centreY - unit / 2.0F
            For i = 0 To pattern.Length - 1
                Dim width As Single = If(pattern(i) = "-"c, DashUnits * unit, unit)
                ' brushFor is called once per mark index, in order.
                FillMark(g, brushFor(i), New RectangleF(x, top, width, unit))
                x += width
                ' No gap after the last mark, so the returned x equals the start plus
                ' PatternWidth.
                If i < pattern.Length - 1 Then x += GapUnits * unit
            Next
        Finally
            g.SmoothingMode = smoothing
        End Try
        Return x
    End Function

    ' Bounds of each mark when Draw() is called with the same arguments, in order.
    Public Shared Function ElementBounds(pattern As String, x As Single,
                                         centreY As Single, unit As Single) As List(Of RectangleF)
        Dim result As New List(Of RectangleF)
        If String.IsNullOrEmpty(pattern) Then Return result
        Dim top = centreY - unit / 2.0F
        For i = 0 To pattern.Length - 1
            Dim width As Single = If(pattern(i) = "-"c, DashUnits * unit, unit)
            result.Add(New RectangleF(x, top, width, unit))
            ' The extra gap after the last mark is never used, so the rectangles match Draw
            ' exactly.
            x += width + GapUnits * unit
        Next
        Return result
    End Function

    Public Shared Sub FillMark(g As Graphics, brush As Brush, rect As RectangleF)
        Dim diameter = rect.Height
        ' A mark no wider than it is tall becomes a circle (a dot); longer marks get two end
        ' circles joined by a rectangle between their centres, so a 12-wide dash at unit 4 fills
        ' x+2 to x+10.
        If rect.Width <= diameter Then
            g.FillEllipse(brush, rect)
        Else
            g.FillEllipse(brush, rect.Left, rect.Top, diameter, diameter)
            g.FillEllipse(brush, rect.Right - diameter, rect.Top, diameter, diameter)
            g.FillRectangle(brush, rect.Left + diameter / 2.0F, rect.Top,
                            rect.Width - diameter, diameter)
        End If
    End Sub
End Class
End Namespace
