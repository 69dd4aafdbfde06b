Namespace CW1
''' <summary>
''' A rich text box composited by the window manager (WS_EX_COMPOSITED), so a transcript that
''' grows many times a second does not flicker while it scrolls.
''' </summary>
Public Class ClassFlickerFreeRichTextBox
    Inherits RichTextBox

    Private Const WS_EX_COMPOSITED As Integer = &H2000000

    Protected Overrides ReadOnly Property CreateParams As CreateParams
        Get
            Dim cp = MyBase.CreateParams
            cp.ExStyle = cp.ExStyle Or WS_EX_COMPOSITED
            Return cp
        End Get
    End Property

End Class
End Namespace
