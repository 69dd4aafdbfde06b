Imports System.ComponentModel

Namespace CW1
''' <summary>A status lamp of the trainer consoles with its label beside it, e.g. the TX or RX lamp.</summary>
Public Class ClassTrainerConsoleLed
    Inherits Control

    Public Enum LedColorKind
        Green
        Amber
        Red
    End Enum

    Public Sub New()
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint Or
                 ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw Or
                 ControlStyles.SupportsTransparentBackColor, True)
        BackColor = Color.Transparent
        Size = New Size(60, 18)
        TabStop = False
    End Sub

    Private _colorKind As LedColorKind = LedColorKind.Green

    <DefaultValue(GetType(LedColorKind), "Green")>
    Public Property ColorKind As LedColorKind
        Get
            Return _colorKind
        End Get
        Set(value As LedColorKind)
            _colorKind = value
            Invalidate()
        End Set
    End Property

    Private _isLit As Boolean

    <DefaultValue(False)>
    Public Property IsLit As Boolean
        Get
            Return _isLit
        End Get
        Set(value As Boolean)
            If _isLit = value Then Return
            _isLit = value
            Invalidate()
        End Set
    End Property

    Protected Overrides Sub OnTextChanged(e As EventArgs)
        MyBase.OnTextChanged(e)
        Invalidate()
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim g = e.Graphics
        ClassRemoteControlV2CheckBox.PaintBackground(Me, g)
        Dim onColour, offColour As Color
        Select Case _colorKind
            Case LedColorKind.Amber
                onColour = ClassRemoteControlV2Theme.LedAmberOn : offColour = ClassRemoteControlV2Theme.LedAmberOff
            Case LedColorKind.Red
                onColour = ClassRemoteControlV2Theme.LedRedOn : offColour = ClassRemoteControlV2Theme.LedRedOff
            Case Else
                onColour = ClassRemoteControlV2Theme.LedGreenOn : offColour = ClassRemoteControlV2Theme.LedGreenOff
        End Select
        Dim lampSize = Math.Min(12, Height)
        ClassRemoteControlV2Led.PaintLamp(g, New Rectangle(0, (Height - lampSize) \ 2, lampSize, lampSize), _isLit, onColour, offColour)
        Using captionFont = ClassTrainerConsoleTheme.CaptionFont()
            TextRenderer.DrawText(g, Text, captionFont, New Rectangle(lampSize + 5, 0, Math.Max(0, Width - lampSize - 5), Height),
                If(_isLit, ClassRemoteControlV2Theme.TextStrong, ClassRemoteControlV2Theme.EngravedLight),
                TextFormatFlags.Left Or TextFormatFlags.VerticalCenter Or TextFormatFlags.SingleLine)
        End Using
    End Sub

End Class
End Namespace
