Namespace CW1
''' <summary>
''' The tab control behind a <see cref="ClassRemoteControlV2TabStrip"/>. Its pages take the page
''' colour as they are added; the strip draws the headers.
''' </summary>
Public Class ClassRemoteControlV2TabHost
    Inherits TabControl

    Protected Overrides Sub OnControlAdded(e As ControlEventArgs)
        MyBase.OnControlAdded(e)
        If TypeOf e.Control Is TabPage Then e.Control.BackColor = ClassRemoteControlV2Theme.PanelBase
    End Sub

End Class
End Namespace
