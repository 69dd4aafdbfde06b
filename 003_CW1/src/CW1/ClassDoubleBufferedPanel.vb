Namespace CW1

''' <summary>
''' ResizeRedraw makes every resize repaint the whole panel, not only newly exposed areas.
''' </summary>
Public Class ClassDoubleBufferedPanel
    Inherits Panel

    Public Sub New()
        ' DoubleBuffered is protected, so enable via SetStyle:
        SetStyle(ControlStyles.UserPaint Or ControlStyles.ResizeRedraw Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.DoubleBuffer, True)

        ' Optional but useful to ensure it takes effect cleanly:
        UpdateStyles()
    End Sub

End Class
End Namespace
