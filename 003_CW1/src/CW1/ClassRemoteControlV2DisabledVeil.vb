Namespace CW1

''' <summary>Paints a veil in the parent's tone (or <see cref="ClassRemoteControlV2Theme.PanelBase"/>) over a control so it fades to the page tone when soft-disabled</summary>
Public NotInheritable Class ClassRemoteControlV2DisabledVeil
    Private Sub New()
    End Sub


    ''' <summary>
    ''' Out of 255, so about two-thirds opaque.
    ''' </summary>
    Public Const VeilAlpha As Integer = 170


    ''' <summary>If <paramref name="dimWhenDisabled"/> is set and <paramref name="control"/> is disabled, fills its client rect with the theme veil. Call this near the end of the host's OnPaint so the veil sits above the control's own paint.</summary>
    Public Shared Sub PaintIfDisabled(control As Control, g As Graphics, dimWhenDisabled As Boolean)


        If Not dimWhenDisabled OrElse control Is Nothing OrElse control.Enabled Then Return
        ' Without a parent, the control's own colour is used.
        Dim parentColour As Color = If(control.Parent IsNot Nothing, control.Parent.BackColor, control.BackColor)
        ' A fully transparent tone would make the veil invisible, because FromArgb only replaces
        ' alpha and keeps this colour's RGB.
        If parentColour.A = 0 Then parentColour = ClassRemoteControlV2Theme.PanelBase
        Using veil As New SolidBrush(Color.FromArgb(VeilAlpha, parentColour))
            g.FillRectangle(veil, control.ClientRectangle)
        End Using
    End Sub


End Class

End Namespace
