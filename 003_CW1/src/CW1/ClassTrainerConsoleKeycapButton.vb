Imports System.ComponentModel

Namespace CW1
''' <summary>
''' A keyboard-key button of the trainer consoles: the label in the middle and the key that
''' triggers it (<see cref="CapText"/>, e.g. "F1") engraved in the top-left corner.
''' <see cref="GlowActive"/> lights the key amber; <see cref="Outlined"/> draws it as an outline.
''' </summary>
Public Class ClassTrainerConsoleKeycapButton
    Inherits ClassRemoteControlV2RigButton

    Public Sub New()
        Size = New Size(70, 34)
        ShowActiveLed = False
    End Sub

    Private _capText As String = ""

    Public Property CapText As String
        Get
            Return _capText
        End Get
        Set(value As String)
            _capText = If(value, "")
            Invalidate()
        End Set
    End Property

    Private _glowActive As Boolean

    <DefaultValue(False)>
    Public Property GlowActive As Boolean
        Get
            Return _glowActive
        End Get
        Set(value As Boolean)
            If _glowActive = value Then Return
            _glowActive = value
            Invalidate()
        End Set
    End Property

    Private _outlined As Boolean

    <DefaultValue(False)>
    Public Property Outlined As Boolean
        Get
            Return _outlined
        End Get
        Set(value As Boolean)
            _outlined = value
            Invalidate()
        End Set
    End Property

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim g = e.Graphics
        ClassRemoteControlV2CheckBox.PaintBackground(Me, g)
        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        Dim glow = ClassRemoteControlV2Theme.DigitActive
        Dim key As New Rectangle(1, 1, Width - 3, Height - 3 - If(IsPressed, 0, 2))
        If IsPressed Then key.Offset(0, 2)
        Using path = ClassRemoteControlV2RigButton.RoundedPath(key, 4)
            If Not _outlined Then
                ' The key's side shows below the face until it is pressed down.
                If Not IsPressed Then
                    Using side As New SolidBrush(ClassRemoteControlV2Theme.ReadoutWell),
                          sidePath = ClassRemoteControlV2RigButton.RoundedPath(New Rectangle(1, 3, Width - 3, Height - 4), 4)
                        g.FillPath(side, sidePath)
                    End Using
                End If
                Dim face = If(_glowActive AndAlso Enabled, ClassRemoteControlV2RigButton.BlendColour(glow, ClassRemoteControlV2Theme.SurfaceControl, 0.7),
                           If(IsHovered AndAlso Enabled, ClassRemoteControlV2Theme.SurfaceControlHover, ClassRemoteControlV2Theme.SurfaceControl))
                Using brush As New SolidBrush(face)
                    g.FillPath(brush, path)
                End Using
            End If
            Using pen As New Pen(If(_glowActive AndAlso Enabled, glow, ClassRemoteControlV2Theme.SurfaceControlBorder), If(_glowActive, 1.5F, 1.0F))
                g.DrawPath(pen, path)
            End Using
        End Using
        Dim textColour = If(Not Enabled, ClassRemoteControlV2Theme.TextDisabled, If(_glowActive, ClassRemoteControlV2Theme.TextStrong, ClassRemoteControlV2Theme.ButtonFaceText))
        TextRenderer.DrawText(g, Text, Font, key, textColour,
            TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter Or TextFormatFlags.SingleLine Or TextFormatFlags.EndEllipsis)
        If _capText.Length > 0 Then
            Using capFont = ClassRemoteControlV2Theme.MicroFont()
                TextRenderer.DrawText(g, _capText, capFont, New Point(key.X + 3, key.Y + 1),
                    If(_glowActive, glow, ClassRemoteControlV2Theme.EngravedDim), TextFormatFlags.NoPadding)
            End Using
        End If
    End Sub

End Class
End Namespace
