Imports CW1

Namespace CW1
''' <summary>
''' The sheet legend: a swatch-and-label key per tint plus the hover note;
''' ContentWidth lets the host measure the strip.
''' </summary>
Public Class ClassRxGroupsLegend
    Inherits Control

    Private Const SwatchSize As Integer = 13
    Private Const SwatchGap As Integer = 5
    Private Const ItemGap As Integer = 18

    ''' <summary>The font this control creates and owns; disposed with the control.</summary>
    Private ReadOnly legendFont As Font

    ''' <summary>The sheet's one-line hint, drawn after the colour key.</summary>
    Friend Const HoverNote As String = "Top: sent, bottom: typed. Point at a cell for details."

    ''' <summary>The colour key, one swatch and label per tint.</summary>
    Friend Shared ReadOnly Items As (Color As Color, Label As String)() = {
        (ClassRxGroupsSheet.CorrectTint, "correct"),
        (ClassRxGroupsSheet.WrongTint, "wrong"),
        (ClassRxGroupsSheet.MissedTint, "missed"),
        (ClassRxGroupsSheet.ExtraTint, "extra")}

    Public Sub New()
        ' SupportsTransparentBackColor is required before BackColor can be set to Transparent
        ' below.
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer _
            Or ControlStyles.ResizeRedraw Or ControlStyles.UserPaint Or ControlStyles.SupportsTransparentBackColor, True)
        TabStop = False
        BackColor = Color.Transparent
        ' A pixel unit keeps the text 13 px high. ContentWidth measures with this same Font.
        legendFont = New Font("Segoe UI", 13.0F, FontStyle.Regular, GraphicsUnit.Pixel)
        Font = legendFont
        ' This is a shared event, so it keeps the control reachable until Dispose removes the
        ' handler.
        AddHandler ClassRemoteControlV2Theme.ThemeChanged, AddressOf OnThemeChanged
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then RemoveHandler ClassRemoteControlV2Theme.ThemeChanged, AddressOf OnThemeChanged
        MyBase.Dispose(disposing)
        If disposing Then legendFont?.Dispose()
    End Sub

    Private Sub OnThemeChanged()
        ' The theme event can still arrive after disposal.
        If IsDisposed Then Return
        ' The event may be raised off the UI thread. If the post fails, for instance because there
        ' is no handle, the repaint is skipped.
        If InvokeRequired Then
            Try
                BeginInvoke(Sub()
                                Invalidate()
                            End Sub)
            Catch
            End Try
        Else
            Invalidate()
        End If
    End Sub

    ''' <summary>The control's full width - every item's gaps and label plus the
    ''' hover note at their measured widths - so a host can clip a strip that has
    ''' no room for it.</summary>
    Friend Function ContentWidth() As Integer
        Dim width As Integer = 0
        For Each item In Items
            ' This mirrors OnPaint: one ItemGap covers the swatch, since 13 + 5 = 18, then the
            ' label, then a second ItemGap.
            width += ItemGap + TextRenderer.MeasureText(item.Label, Font, Size.Empty, TextFormatFlags.NoPadding).Width + ItemGap
        Next
        Return width + TextRenderer.MeasureText(HoverNote, Font, Size.Empty, TextFormatFlags.NoPadding).Width
    End Function

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        MyBase.OnPaint(e)
        Dim g As Graphics = e.Graphics
        Dim x As Integer = 0
        Dim flags As TextFormatFlags = TextFormatFlags.VerticalCenter Or TextFormatFlags.NoPadding Or TextFormatFlags.SingleLine
        ' The swatch is centred vertically. For example, Height 21 gives y 4.
        Dim swatchY As Integer = (Height - SwatchSize) \ 2

        ' each swatch sits on the readout well colour inside a control border.
        Using wellBrush As New SolidBrush(ClassRemoteControlV2Theme.ReadoutWell),
              borderPen As New Pen(ClassRemoteControlV2Theme.SurfaceControlBorder)
            For Each item In Items
                Dim swatch As New Rectangle(x, swatchY, SwatchSize, SwatchSize)
                ' The well is filled first so a translucent tint blends over the well colour
                ' instead of the parent.
                g.FillRectangle(wellBrush, swatch)
                Using brush As New SolidBrush(item.Color)
                    g.FillRectangle(brush, swatch)
                End Using
                ' DrawRectangle covers width+1 pixels, so the -1 keeps the outline inside the 13
                ' px square.
                g.DrawRectangle(borderPen, swatch.X, swatch.Y, swatch.Width - 1, swatch.Height - 1)
                x += ItemGap
                Dim labelWidth As Integer = TextRenderer.MeasureText(item.Label, Font, Size.Empty, TextFormatFlags.NoPadding).Width
                ' The two extra pixels keep the measured label from losing its last column.
                TextRenderer.DrawText(g, item.Label, Font, New Rectangle(x, 0, labelWidth + 2, Height),
                    ClassRemoteControlV2Theme.EngravedLight, flags)
                x += labelWidth + ItemGap
            Next
        End Using

        ' the hover note trails the legend items in the dim engraved colour.
        TextRenderer.DrawText(g, HoverNote, Font, New Rectangle(x, 0, Math.Max(0, Width - x), Height),
            ClassRemoteControlV2Theme.EngravedDim, flags Or TextFormatFlags.EndEllipsis)
    End Sub
End Class
End Namespace
