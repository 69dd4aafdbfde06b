Imports System.ComponentModel

Namespace CW1
''' <summary>
''' Flat tab headers for a <see cref="TabControl"/> whose own headers are collapsed: one label per
''' page, the selected one in strong text over an accent underline. A click selects the page.
''' </summary>
Public Class ClassRemoteControlV2TabStrip
    Inherits Control

    Private Const TabPadding As Integer = 28
    Private _hoverIndex As Integer = -1
    Private _clip As Rectangle

    Public Sub New()
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint Or
                 ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw, True)
        BackColor = ClassRemoteControlV2Theme.PanelBase
        Size = New Size(400, 30)
        Cursor = Cursors.Hand
    End Sub

    Private _base As TabControl

    <DefaultValue(GetType(TabControl), Nothing)>
    Public Property BaseTabControl As TabControl
        Get
            Return _base
        End Get
        Set(value As TabControl)
            If _base IsNot Nothing Then
                RemoveHandler _base.SelectedIndexChanged, AddressOf OnBaseChanged
                RemoveHandler _base.ControlAdded, AddressOf OnBaseChanged
                RemoveHandler _base.ControlRemoved, AddressOf OnBaseChanged
                RemoveHandler _base.Layout, AddressOf OnBaseLayout
            End If
            _base = value
            If _base IsNot Nothing Then
                AddHandler _base.SelectedIndexChanged, AddressOf OnBaseChanged
                AddHandler _base.ControlAdded, AddressOf OnBaseChanged
                AddHandler _base.ControlRemoved, AddressOf OnBaseChanged
                AddHandler _base.Layout, AddressOf OnBaseLayout
            End If
            Invalidate()
        End Set
    End Property

    Private Sub OnBaseChanged(sender As Object, e As EventArgs)
        Invalidate()
    End Sub

    ''' <summary>
    ''' The tab control shows only its page area: its own frame and collapsed headers would draw a
    ''' light border round the dark pages.
    ''' </summary>
    Private Sub OnBaseLayout(sender As Object, e As LayoutEventArgs)
        Dim pages = _base.DisplayRectangle
        If pages.Width <= 0 OrElse pages.Height <= 0 OrElse pages = _clip Then Return
        _clip = pages
        _base.Region = New Region(pages)
    End Sub

    ''' <summary>The header rectangles, one per page, left to right.</summary>
    Private Function TabRects() As List(Of Rectangle)
        Dim rects As New List(Of Rectangle)
        If _base Is Nothing Then Return rects
        Dim x As Integer = 0
        For Each page As TabPage In _base.TabPages
            Dim w = TextRenderer.MeasureText(page.Text, Font).Width + TabPadding
            rects.Add(New Rectangle(x, 0, w, Height))
            x += w
        Next
        Return rects
    End Function

    Private Function IndexAt(p As Point) As Integer
        Return TabRects().FindIndex(Function(r) r.Contains(p))
    End Function

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        Dim i = IndexAt(e.Location)
        If i >= 0 AndAlso _base IsNot Nothing Then _base.SelectedIndex = i
    End Sub

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        Dim i = IndexAt(e.Location)
        If i = _hoverIndex Then Return
        _hoverIndex = i
        Invalidate()
    End Sub

    Protected Overrides Sub OnMouseLeave(e As EventArgs)
        MyBase.OnMouseLeave(e)
        _hoverIndex = -1
        Invalidate()
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim g = e.Graphics
        g.Clear(BackColor)
        Using divider As New Pen(ClassRemoteControlV2Theme.SurfaceDivider)
            g.DrawLine(divider, 0, Height - 1, Width, Height - 1)
        End Using
        If _base Is Nothing Then Return
        Dim rects = TabRects()
        For i = 0 To rects.Count - 1
            Dim selected As Boolean = i = _base.SelectedIndex
            If i = _hoverIndex AndAlso Not selected Then
                Using hover As New SolidBrush(ClassRemoteControlV2Theme.Surface)
                    g.FillRectangle(hover, rects(i))
                End Using
            End If
            Dim colour As Color = If(Not Enabled, ClassRemoteControlV2Theme.TextDisabled,
                                  If(selected, ClassRemoteControlV2Theme.TextStrong, ClassRemoteControlV2Theme.EngravedLight))
            TextRenderer.DrawText(g, _base.TabPages(i).Text, Font, rects(i), colour,
                TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter Or TextFormatFlags.SingleLine)
            If selected Then
                Using accent As New SolidBrush(ClassRemoteControlV2Theme.AccentColor)
                    g.FillRectangle(accent, rects(i).X + 6, Height - 3, rects(i).Width - 12, 3)
                End Using
            End If
        Next
    End Sub

End Class
End Namespace
