Imports System.ComponentModel

Namespace CW1
''' <summary>
''' The title bar of a borderless console window: the brand on the left, the window's status text
''' beside it, and on the right an optional action (keep-on-top pin), minimise and close. Dragging
''' the bar moves the window; a double click maximises a window that allows it.
''' </summary>
Public Class ClassRemoteControlV2ChromeBar
    Inherits Panel

    ''' <summary>The optional action button was clicked.</summary>
    Public Event ActionButtonClicked()

    Private Const ButtonWidth As Integer = 44

    Private Enum Zone
        None
        Close
        Minimize
        Action
    End Enum

    Private _hover As Zone = Zone.None
    Private _dragging As Boolean
    Private _dragStartCursor As Point
    Private _dragStartWindow As Point
    Private _keepOnTop As Boolean

    Public Sub New()
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint Or
                 ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw, True)
        BackColor = ClassRemoteControlV2Theme.ChromeBar
        Size = New Size(400, 40)
        If Not ClassDesignerHelper.IsInDesignerHost() Then
            AddHandler ClassRemoteControlV2Theme.ThemeChanged, AddressOf OnThemeChanged
        End If
    End Sub

    Private _brandText As String = ""

    Public Property BrandText As String
        Get
            Return _brandText
        End Get
        Set(value As String)
            _brandText = If(value, "")
            Invalidate()
        End Set
    End Property

    Private _statusText As String = ""

    Public Property StatusText As String
        Get
            Return _statusText
        End Get
        Set(value As String)
            _statusText = If(value, "")
            Invalidate()
        End Set
    End Property

    Private _statusColor As Color = Color.Empty

    ''' <summary>Empty draws the status in the engraved text colour.</summary>
    Public Property StatusColor As Color
        Get
            Return _statusColor
        End Get
        Set(value As Color)
            _statusColor = value
            Invalidate()
        End Set
    End Property

    Private _showMinimize As Boolean = True

    <DefaultValue(True)>
    Public Property ShowMinimize As Boolean
        Get
            Return _showMinimize
        End Get
        Set(value As Boolean)
            _showMinimize = value
            Invalidate()
        End Set
    End Property

    Private _showActionButton As Boolean

    <DefaultValue(False)>
    Public Property ShowActionButton As Boolean
        Get
            Return _showActionButton
        End Get
        Set(value As Boolean)
            _showActionButton = value
            Invalidate()
        End Set
    End Property

    ''' <summary>Shows the action button as the keep-on-top pin, lit while <paramref name="onTop"/>.</summary>
    Public Sub ShowKeepOnTopState(onTop As Boolean)
        _keepOnTop = onTop
        Invalidate()
    End Sub

    Private Function ZoneRect(z As Zone) As Rectangle
        Dim x As Integer = Width - ButtonWidth
        If z = Zone.Close Then Return New Rectangle(x, 0, ButtonWidth, Height)
        If _showMinimize Then
            x -= ButtonWidth
            If z = Zone.Minimize Then Return New Rectangle(x, 0, ButtonWidth, Height)
        End If
        If _showActionButton Then
            x -= ButtonWidth
            If z = Zone.Action Then Return New Rectangle(x, 0, ButtonWidth, Height)
        End If
        Return Rectangle.Empty
    End Function

    Private Function ZoneAt(p As Point) As Zone
        For Each z In {Zone.Close, Zone.Minimize, Zone.Action}
            If ZoneRect(z).Contains(p) Then Return z
        Next
        Return Zone.None
    End Function

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        If e.Button <> MouseButtons.Left OrElse ZoneAt(e.Location) <> Zone.None Then Return
        Dim form = FindForm()
        If form Is Nothing OrElse form.WindowState <> FormWindowState.Normal Then Return
        _dragging = True
        _dragStartCursor = Cursor.Position
        _dragStartWindow = form.Location
    End Sub

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        If _dragging Then
            Dim form = FindForm()
            Dim now = Cursor.Position
            If form IsNot Nothing Then form.Location = New Point(_dragStartWindow.X + now.X - _dragStartCursor.X, _dragStartWindow.Y + now.Y - _dragStartCursor.Y)
            Return
        End If
        Dim z = ZoneAt(e.Location)
        If z = _hover Then Return
        _hover = z
        Invalidate()
    End Sub

    Protected Overrides Sub OnMouseLeave(e As EventArgs)
        MyBase.OnMouseLeave(e)
        _hover = Zone.None
        Invalidate()
    End Sub

    Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
        MyBase.OnMouseUp(e)
        If _dragging Then
            _dragging = False
            Return
        End If
        If e.Button <> MouseButtons.Left Then Return
        Dim form = FindForm()
        Select Case ZoneAt(e.Location)
            Case Zone.Close
                form?.Close()
            Case Zone.Minimize
                If form IsNot Nothing Then form.WindowState = FormWindowState.Minimized
            Case Zone.Action
                RaiseEvent ActionButtonClicked()
        End Select
    End Sub

    Protected Overrides Sub OnMouseDoubleClick(e As MouseEventArgs)
        MyBase.OnMouseDoubleClick(e)
        Dim form = TryCast(FindForm(), ClassRemoteControlV2FormBase)
        If form Is Nothing OrElse Not form.Maximizable OrElse ZoneAt(e.Location) <> Zone.None Then Return
        form.WindowState = If(form.WindowState = FormWindowState.Maximized, FormWindowState.Normal, FormWindowState.Maximized)
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim g = e.Graphics
        g.Clear(ClassRemoteControlV2Theme.ChromeBar)
        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        Dim x As Integer = 14
        If _brandText.Length > 0 Then
            Using brandFont As New Font("Segoe UI", 10.0F, FontStyle.Bold, GraphicsUnit.Point)
                Dim w = TextRenderer.MeasureText(_brandText, brandFont).Width
                TextRenderer.DrawText(g, _brandText, brandFont, New Rectangle(x, 0, w, Height), ClassRemoteControlV2Theme.DigitActive,
                    TextFormatFlags.VerticalCenter Or TextFormatFlags.SingleLine)
                x += w + 10
            End Using
        End If
        Dim buttonsLeft As Integer = Width - ButtonWidth * (1 + If(_showMinimize, 1, 0) + If(_showActionButton, 1, 0))
        If _statusText.Length > 0 Then
            TextRenderer.DrawText(g, _statusText, Font, New Rectangle(x, 0, Math.Max(0, buttonsLeft - x - 8), Height),
                If(_statusColor.IsEmpty, ClassRemoteControlV2Theme.EngravedLight, _statusColor),
                TextFormatFlags.VerticalCenter Or TextFormatFlags.SingleLine Or TextFormatFlags.EndEllipsis)
        End If

        For Each z In {Zone.Close, Zone.Minimize, Zone.Action}
            Dim r = ZoneRect(z)
            If r.IsEmpty Then Continue For
            If z = _hover Then
                Using hover As New SolidBrush(If(z = Zone.Close, ClassRemoteControlV2Theme.LedRedOn, ClassRemoteControlV2Theme.SurfaceControlHover))
                    g.FillRectangle(hover, r)
                End Using
            End If
            Dim cx = r.X + r.Width \ 2, cy = r.Height \ 2
            Dim ink As Color = If(z = Zone.Action AndAlso _keepOnTop, ClassRemoteControlV2Theme.AccentColor, ClassRemoteControlV2Theme.TextPrimary)
            Using pen As New Pen(ink, 1.5F)
                Select Case z
                    Case Zone.Close
                        g.DrawLine(pen, cx - 5, cy - 5, cx + 5, cy + 5)
                        g.DrawLine(pen, cx - 5, cy + 5, cx + 5, cy - 5)
                    Case Zone.Minimize
                        g.DrawLine(pen, cx - 5, cy, cx + 5, cy)
                    Case Zone.Action
                        ' A pin: head, needle and the plate it is stuck through.
                        g.DrawEllipse(pen, cx - 4, cy - 8, 8, 8)
                        g.DrawLine(pen, cx, cy, cx, cy + 7)
                        g.DrawLine(pen, cx - 6, cy, cx + 6, cy)
                End Select
            End Using
        Next
        Using divider As New Pen(ClassRemoteControlV2Theme.SurfaceDivider)
            g.DrawLine(divider, 0, Height - 1, Width, Height - 1)
        End Using
    End Sub

    Private Sub OnThemeChanged()
        ClassRemoteControlV2Theme.Repaint(Me)
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then RemoveHandler ClassRemoteControlV2Theme.ThemeChanged, AddressOf OnThemeChanged
        MyBase.Dispose(disposing)
    End Sub

End Class
End Namespace
