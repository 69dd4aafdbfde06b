Imports System.ComponentModel

Namespace CW1
''' <summary>
''' The console switch: a 16 px square indicator and the text beside it, 24 px of chrome in all.
''' Checked fills the square with the accent and a tick; the third state shows an empty dash, or,
''' with <see cref="ThirdStateIsHeavy"/>, a full red square with a double tick (OFF, ON, HEAVY).
''' </summary>
Public Class ClassRemoteControlV2CheckBox
    Inherits CheckBox

    Friend Const IndicatorSize As Integer = 16
    ''' <summary>Indicator plus the gap before the text.</summary>
    Friend Const Chrome As Integer = 24

    Public Sub New()
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint Or
                 ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw Or
                 ControlStyles.SupportsTransparentBackColor, True)
        BackColor = Color.Transparent
        ForeColor = ClassRemoteControlV2Theme.TextPrimary
        Cursor = Cursors.Hand
    End Sub

    Private _thirdStateIsHeavy As Boolean

    ''' <summary>Draws the indeterminate state as a stronger ON (HEAVY) instead of a partial one.</summary>
    <DefaultValue(False)>
    Public Property ThirdStateIsHeavy As Boolean
        Get
            Return _thirdStateIsHeavy
        End Get
        Set(value As Boolean)
            _thirdStateIsHeavy = value
            Invalidate()
        End Set
    End Property

    ' The state CheckStateChanged last reported.
    Private _notifiedState As CheckState

    ''' <summary>Mono's Checked setter raises CheckedChanged alone; here CheckStateChanged follows
    ''' every change of the state, as on Windows, and once.</summary>
    Protected Overrides Sub OnCheckedChanged(e As EventArgs)
        MyBase.OnCheckedChanged(e)
        If CheckState <> _notifiedState Then OnCheckStateChanged(e)
    End Sub

    Protected Overrides Sub OnCheckStateChanged(e As EventArgs)
        If CheckState = _notifiedState Then Return
        _notifiedState = CheckState
        MyBase.OnCheckStateChanged(e)
    End Sub

    ''' <summary>
    ''' A three-state click steps OFF, ON, third state, OFF, as on Windows; Mono's CheckBox would
    ''' step OFF, third state, ON. The Click event still follows the change.
    ''' </summary>
    Protected Overrides Sub OnClick(e As EventArgs)
        If Not (ThreeState AndAlso AutoCheck) Then
            MyBase.OnClick(e)
            Return
        End If
        Select Case CheckState
            Case CheckState.Unchecked : CheckState = CheckState.Checked
            Case CheckState.Checked : CheckState = CheckState.Indeterminate
            Case Else : CheckState = CheckState.Unchecked
        End Select
        AutoCheck = False
        Try
            MyBase.OnClick(e)
        Finally
            AutoCheck = True
        End Try
    End Sub

    Public Overrides Function GetPreferredSize(proposedSize As Size) As Size
        Return PreferredIndicatorSize(Me)
    End Function

    Friend Shared Function PreferredIndicatorSize(c As Control) As Size
        Dim textSize = TextRenderer.MeasureText(If(c.Text, ""), c.Font)
        Return New Size(textSize.Width + Chrome, Math.Max(textSize.Height, IndicatorSize + 2))
    End Function

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim g = e.Graphics
        PaintBackground(Me, g)
        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        Dim box As New Rectangle(0, (Height - IndicatorSize) \ 2, IndicatorSize - 1, IndicatorSize - 1)
        Dim heavy As Boolean = CheckState = CheckState.Indeterminate AndAlso _thirdStateIsHeavy
        Dim filled As Boolean = CheckState = CheckState.Checked OrElse heavy
        Dim fill As Color = If(Not filled, ClassRemoteControlV2Theme.ReadoutWell,
                            If(Not Enabled, ClassRemoteControlV2Theme.SurfaceSelected,
                            If(heavy, ClassRemoteControlV2Theme.LedRedOn, ClassRemoteControlV2Theme.AccentColor)))
        Using path = ClassRemoteControlV2RigButton.RoundedPath(box, 3),
              brush As New SolidBrush(fill),
              border As New Pen(If(Focused AndAlso ShowFocusCues, ClassRemoteControlV2Theme.DigitActive, ClassRemoteControlV2Theme.SurfaceControlBorder))
            g.FillPath(brush, path)
            g.DrawPath(border, path)
        End Using
        Using mark As New Pen(ClassRemoteControlV2Theme.ReadoutWell, 2.0F)
            If filled Then
                g.DrawLines(mark, {New Point(box.X + 3, box.Y + 8), New Point(box.X + 6, box.Y + 11), New Point(box.X + 12, box.Y + 4)})
                If heavy Then g.DrawLine(mark, box.X + 3, box.Y + 4, box.X + 6, box.Y + 7)
            ElseIf CheckState = CheckState.Indeterminate Then
                mark.Color = ClassRemoteControlV2Theme.EngravedLight
                g.DrawLine(mark, box.X + 4, box.Y + 8, box.X + 11, box.Y + 8)
            End If
        End Using
        DrawIndicatorText(Me, g)
    End Sub

    ''' <summary>The parent's colour behind a transparent control, so text edges blend.</summary>
    Friend Shared Sub PaintBackground(c As Control, g As Graphics)
        Dim back As Color = c.BackColor
        If back.A < 255 Then back = If(c.Parent IsNot Nothing AndAlso c.Parent.BackColor.A = 255, c.Parent.BackColor, ClassRemoteControlV2Theme.PanelBase)
        g.Clear(back)
    End Sub

    Friend Shared Sub DrawIndicatorText(c As Control, g As Graphics)
        Dim textRect As New Rectangle(Chrome, 0, Math.Max(0, c.Width - Chrome), c.Height)
        TextRenderer.DrawText(g, c.Text, c.Font, textRect,
            If(c.Enabled, c.ForeColor, ClassRemoteControlV2Theme.TextDisabled),
            TextFormatFlags.Left Or TextFormatFlags.VerticalCenter Or TextFormatFlags.SingleLine Or TextFormatFlags.EndEllipsis)
    End Sub

End Class
End Namespace
