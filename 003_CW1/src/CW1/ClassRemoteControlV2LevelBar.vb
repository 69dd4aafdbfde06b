Namespace CW1
''' <summary>
''' One-row level bar for the V2 tiles. Shows the live input level fill and a
''' status hint drawn BELOW the bar. It is redrawn only when the level / hint
''' actually changes. Clipping pins a bright-red end segment on the bar.
''' </summary>
Public Class ClassRemoteControlV2LevelBar : Inherits Control

    Private Const LevelMinDb As Double = -40.0
    Private Const GoodLowDb As Double = -20.0
    Private Const GoodHighDb As Double = -6.0
    Private Const BarHeight As Integer = 10
    Private Const ClipSegmentWidth As Integer = 5

    Private _active As Boolean
    ''' <summary>
    ''' NaN means no level has been reported yet. The fill is skipped while the level is NaN.
    ''' </summary>
    Private _levelDb As Double = Double.NaN
    Private _clipping As Boolean
    Private _hint As String = ""
    Private _hintFont As Font

    Public Sub New()
        SetStyle(ControlStyles.SupportsTransparentBackColor Or ControlStyles.UserPaint Or
                 ControlStyles.OptimizedDoubleBuffer Or ControlStyles.AllPaintingInWmPaint Or
                 ControlStyles.ResizeRedraw, True)
        BackColor = Color.Transparent
        Size = New Size(103, 23)
        TabStop = False
        _hintFont = New Font("Segoe UI", 7.0F, FontStyle.Bold, GraphicsUnit.Point)
        If Not ClassDesignerHelper.IsInDesignerHost() Then
            AddHandler ClassRemoteControlV2Theme.ThemeChanged, AddressOf OnThemeChanged
        End If
    End Sub

    ''' <summary>The most recent hint.</summary>
    <ComponentModel.Browsable(False)>
    Public ReadOnly Property Hint As String
        Get
            Return _hint
        End Get
    End Property

    ''' <summary>
    ''' Set the live level. <paramref name="clipping"/> pins a red end segment.
    ''' <paramref name="hint"/> is the status word drawn below the bar.
    ''' Redraws only when something visibly changed.
    ''' </summary>
    Public Sub SetLevel(active As Boolean, levelDb As Double, clipping As Boolean, hint As String)
        Dim h As String = If(hint, "")
        ' Levels are compared at whole-dB resolution, so sub-dB jitter does not trigger a repaint.
        ' The new values are still stored below, even when nothing repaints.
        Dim changed As Boolean = (active <> _active) OrElse (clipping <> _clipping) OrElse
                                  h <> _hint OrElse Not SameRounded(levelDb, _levelDb)
        _active = active
        _levelDb = levelDb
        _clipping = clipping
        _hint = h
        If changed Then Invalidate()
    End Sub

    Private Shared Function SameRounded(a As Double, b As Double) As Boolean
        ' NaN never equals NaN, so two NaNs count as the same and NaN against a number counts as a
        ' change.
        If Double.IsNaN(a) OrElse Double.IsNaN(b) Then Return Double.IsNaN(a) = Double.IsNaN(b)
        Return Math.Round(a) = Math.Round(b)
    End Function

    Private Shared Function LevelFraction(db As Double) As Double
        ' Maps -40..0 dB onto 0..1, clamped. For example, -20 dB gives 0.5, -6 dB gives 0.85, and
        ' anything above 0 dB gives 1.
        Return Math.Max(0.0, Math.Min(1.0, (db - LevelMinDb) / (0.0 - LevelMinDb)))
    End Function

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        Dim g = e.Graphics
        Dim bar As New Rectangle(0, 0, ClientSize.Width, Math.Min(BarHeight, ClientSize.Height))
        ' Below this size the 1 px inset leaves no usable interior.
        If bar.Width < 8 OrElse bar.Height < 4 Then Return

        ' Dark track.
        Using track As New SolidBrush(Color.Black)
            g.FillRectangle(track, bar)
        End Using

        ' Excludes the 1 px border on each side. At width 103, innerW is 101, zoneX is 51
        ' (CInt(50.5) rounds to even) and redX is 87.
        Dim innerW As Integer = bar.Width - 2
        Dim zoneX As Integer = bar.X + 1 + CInt(LevelFraction(GoodLowDb) * innerW)
        Dim redX As Integer = bar.X + 1 + CInt(LevelFraction(GoodHighDb) * innerW)

        ' Faint green "good zone" backing.
        Using goodFill As New SolidBrush(Color.FromArgb(70, ClassRemoteControlV2Theme.LedGreenCalm))
            ' Width is kept at 1 or more so the zone never disappears.
            g.FillRectangle(goodFill, zoneX, bar.Y + 1, Math.Max(1, redX - zoneX), bar.Height - 2)
        End Using

        ' Live level fill.
        If _active AndAlso Not Double.IsNaN(_levelDb) Then
            Dim fillW As Integer = CInt(LevelFraction(_levelDb) * innerW)
            If fillW > 0 Then
                Dim fillCol As Color
                ' Colour thresholds match the good-zone edges drawn above.
                If _levelDb > GoodHighDb Then
                    fillCol = ClassRemoteControlV2Theme.LedRedOn
                ElseIf _levelDb < GoodLowDb Then
                    fillCol = ClassRemoteControlV2Theme.WellMutedText
                Else
                    fillCol = ClassRemoteControlV2Theme.LedGreenCalm
                End If
                Using fill As New SolidBrush(fillCol)
                    g.FillRectangle(fill, bar.X + 1, bar.Y + 1, fillW, bar.Height - 2)
                End Using
            End If
        End If

        ' Clip overlay - a bright, unmissable red end segment.
        If _active AndAlso _clipping Then
            Using redBrush As New SolidBrush(ClassRemoteControlV2Theme.LedRedOn)
                ' Sits just inside the right border, so the border drawn later still frames it.
                g.FillRectangle(redBrush, bar.Right - 1 - ClipSegmentWidth, bar.Y + 1,
                                ClipSegmentWidth, bar.Height - 2)
            End Using
        End If

        ' Border.
        Using border As New Pen(ClassRemoteControlV2Theme.WellMutedText)
            g.DrawRectangle(border, bar.X, bar.Y, bar.Width - 1, bar.Height - 1)
        End Using

        ' Hint drawn BELOW the bar, in a coloured bold sans. Not drawn when the
        ' bar is inactive or there is no room below it.
        If _active AndAlso _hint.Length > 0 Then
            ' The bar uses up to 10 px plus a 1 px gap, so this leaves at least 8 px for the text.
            If ClientSize.Height > 18 Then
                ' CLIPPING gets red, everything else amber.
                Dim hintColor As Color = If(_hint.Contains("CLIPPING"),
                    ClassRemoteControlV2Theme.LedRedOn,
                    ClassRemoteControlV2Theme.LedAmberOn)
                Dim textRect As New Rectangle(0, bar.Bottom + 1, ClientSize.Width, ClientSize.Height - bar.Bottom - 1)
                TextRenderer.DrawText(g, _hint, _hintFont, textRect,
                    hintColor, TextFormatFlags.SingleLine Or TextFormatFlags.EndEllipsis Or TextFormatFlags.NoPadding)
            End If
        End If
    End Sub

    Private Sub OnThemeChanged()
        If IsDisposed Then Return
        ' ThemeChanged may be raised off the UI thread. Without a handle there is nothing to
        ' invalidate yet, and BeginInvoke would fail.
        If InvokeRequired Then
            If IsHandleCreated Then BeginInvoke(New Action(Sub() Invalidate()))
        Else
            Invalidate()
        End If
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            ' The handler is on a shared event. If it were not removed, the event would keep this
            ' disposed control alive and keep calling into it.
            RemoveHandler ClassRemoteControlV2Theme.ThemeChanged, AddressOf OnThemeChanged
            _hintFont?.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

End Class
End Namespace
