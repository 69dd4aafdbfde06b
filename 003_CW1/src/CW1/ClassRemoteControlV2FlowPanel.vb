Namespace CW1
''' <summary>A flow panel on the page colour that paints through a double buffer, so scrolling rows of tiles does not flicker.</summary>
Public Class ClassRemoteControlV2FlowPanel
    Inherits FlowLayoutPanel

    Public Sub New()
        SetStyle(ControlStyles.OptimizedDoubleBuffer Or ControlStyles.AllPaintingInWmPaint, True)
        BackColor = ClassRemoteControlV2Theme.PanelBase
    End Sub

End Class
End Namespace
