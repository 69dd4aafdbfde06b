Imports System.ComponentModel

Namespace CW1
''' <summary>
''' The base of every console window: borderless, on the page colour, framed by a 1 px window
''' border. The window draws no title bar of its own; each form adds a
''' <see cref="ClassRemoteControlV2ChromeBar"/> into its top padding. A <see cref="Sizable"/>
''' window can be resized by dragging its edges, a <see cref="Maximizable"/> one maximised from
''' the chrome bar. The designed palette is replaced by the operator's theme when the window loads
''' and whenever the theme changes.
''' </summary>
Public Class ClassRemoteControlV2FormBase
    Inherits Form

    ''' <summary>How close to an edge, in pixels, a drag resizes the window.</summary>
    Private Const ResizeGrip As Integer = 6

    Private _resizeEdges As AnchorStyles = AnchorStyles.None
    Private _resizeStartCursor As Point
    Private _resizeStartBounds As Rectangle

    Public Sub New()
        SetStyle(ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw, True)
        FormBorderStyle = FormBorderStyle.None
        BackColor = ClassRemoteControlV2Theme.PanelBase
        ForeColor = ClassRemoteControlV2Theme.TextPrimary
        If Not ClassDesignerHelper.IsInDesignerHost() Then
            AddHandler ClassRemoteControlV2Theme.ThemeChanged, AddressOf OnThemeChanged
        End If
    End Sub

    ''' <summary>Whether dragging the window's edges resizes it.</summary>
    <DefaultValue(True)>
    Public Property Sizable As Boolean = True

    Private _maximizable As Boolean = True

    ''' <summary>Whether a double click on the chrome bar maximises the window.</summary>
    <DefaultValue(True)>
    Public Property Maximizable As Boolean
        Get
            Return _maximizable
        End Get
        Set(value As Boolean)
            _maximizable = value
            MaximizeBox = value
        End Set
    End Property

    Protected Overrides Sub OnLoad(e As EventArgs)
        If Not ClassDesignerHelper.IsInDesignerHost() Then ClassRemoteControlV2Theme.ApplyRuntimePalette(Me)
        MyBase.OnLoad(e)
    End Sub

    Private Sub OnThemeChanged()
        If IsDisposed OrElse Not IsHandleCreated Then Return
        BeginInvoke(New Action(Sub()
                                   ClassRemoteControlV2Theme.ApplyRuntimePalette(Me)
                                   Invalidate(True)
                               End Sub))
    End Sub

    Protected Overrides Sub OnResize(e As EventArgs)
        ' A borderless window would cover the task bar when maximised.
        If WindowState = FormWindowState.Normal Then MaximizedBounds = Screen.FromControl(Me).WorkingArea
        MyBase.OnResize(e)
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        Using pen As New Pen(ClassRemoteControlV2Theme.WindowBorder)
            e.Graphics.DrawRectangle(pen, 0, 0, ClientSize.Width - 1, ClientSize.Height - 1)
        End Using
    End Sub

    ''' <summary>The edges within the grip of <paramref name="p"/>; none unless the window is sizable and normal.</summary>
    Private Function EdgesAt(p As Point) As AnchorStyles
        If Not Sizable OrElse WindowState <> FormWindowState.Normal Then Return AnchorStyles.None
        Dim edges As AnchorStyles = AnchorStyles.None
        If p.X < ResizeGrip Then edges = edges Or AnchorStyles.Left
        If p.X >= ClientSize.Width - ResizeGrip Then edges = edges Or AnchorStyles.Right
        If p.Y < ResizeGrip Then edges = edges Or AnchorStyles.Top
        If p.Y >= ClientSize.Height - ResizeGrip Then edges = edges Or AnchorStyles.Bottom
        Return edges
    End Function

    Private Shared Function CursorFor(edges As AnchorStyles) As Cursor
        Dim horizontal = (edges And (AnchorStyles.Left Or AnchorStyles.Right)) <> 0
        Dim vertical = (edges And (AnchorStyles.Top Or AnchorStyles.Bottom)) <> 0
        If horizontal AndAlso vertical Then
            Return If(edges = (AnchorStyles.Left Or AnchorStyles.Top) OrElse edges = (AnchorStyles.Right Or AnchorStyles.Bottom),
                      Cursors.SizeNWSE, Cursors.SizeNESW)
        End If
        If horizontal Then Return Cursors.SizeWE
        If vertical Then Return Cursors.SizeNS
        Return Cursors.Default
    End Function

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        If e.Button <> MouseButtons.Left Then Return
        _resizeEdges = EdgesAt(e.Location)
        _resizeStartCursor = Cursor.Position
        _resizeStartBounds = Bounds
    End Sub

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        If _resizeEdges = AnchorStyles.None Then
            Cursor = CursorFor(EdgesAt(e.Location))
            Return
        End If
        Dim dx = Cursor.Position.X - _resizeStartCursor.X
        Dim dy = Cursor.Position.Y - _resizeStartCursor.Y
        Dim r = _resizeStartBounds
        Dim minW = Math.Max(MinimumSize.Width, 120), minH = Math.Max(MinimumSize.Height, 80)
        If (_resizeEdges And AnchorStyles.Right) <> 0 Then r.Width = Math.Max(minW, r.Width + dx)
        If (_resizeEdges And AnchorStyles.Bottom) <> 0 Then r.Height = Math.Max(minH, r.Height + dy)
        If (_resizeEdges And AnchorStyles.Left) <> 0 Then
            Dim w = Math.Max(minW, r.Width - dx)
            r.X = r.Right - w : r.Width = w
        End If
        If (_resizeEdges And AnchorStyles.Top) <> 0 Then
            Dim h = Math.Max(minH, r.Height - dy)
            r.Y = r.Bottom - h : r.Height = h
        End If
        Bounds = r
    End Sub

    Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
        MyBase.OnMouseUp(e)
        _resizeEdges = AnchorStyles.None
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then RemoveHandler ClassRemoteControlV2Theme.ThemeChanged, AddressOf OnThemeChanged
        MyBase.Dispose(disposing)
    End Sub

End Class
End Namespace
