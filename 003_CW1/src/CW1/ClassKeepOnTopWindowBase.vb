Namespace CW1
''' <summary>
''' A free window under the v2 title chrome that can be kept on top with its title-bar toggle;
''' the toggle is remembered in a setting of the window's own for the next one, and the window's
''' place is saved.
''' </summary>
Public MustInherit Class ClassKeepOnTopWindowBase
    Inherits ClassRemoteControlV2FormBase

    Private ReadOnly _chromeBar As ClassRemoteControlV2ChromeBar

    Protected Sub New(title As String, size As Size, brandText As String)
        Text = title
        ClientSize = size
        Padding = New Padding(3, 46, 3, 3)
        BackColor = ClassRemoteControlV2Theme.Surface
        If ClassDesignerHelper.IsInDesignerHost() Then Return
        _chromeBar = New ClassRemoteControlV2ChromeBar With {
            .Location = New Point(0, 0), .Size = New Size(ClientSize.Width, 40),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right, .BrandText = brandText, .ShowActionButton = True}
        Controls.Add(_chromeBar)
        _chromeBar.BringToFront()
        AddHandler _chromeBar.ActionButtonClicked, AddressOf ToggleKeepOnTop
        AddHandler Load, Sub()
                             ClassWindowStateManager.RestoreWindowState(Me)
                             TopMost = KeepOnTopSetting
                             _chromeBar.ShowKeepOnTopState(TopMost)
                         End Sub
        AddHandler FormClosing, Sub() ClassWindowStateManager.SaveWindowState(Me)
    End Sub

    ''' <summary>Fills the window with its content, in the readout colours.</summary>
    Protected Sub ShowContent(content As Control)
        content.BackColor = ClassRemoteControlV2Theme.ReadoutWell
        content.ForeColor = ClassRemoteControlV2Theme.TextPrimary
        Controls.Add(content)
    End Sub

    ''' <summary>The setting that remembers keep-on-top for the next window.</summary>
    Protected MustOverride Property KeepOnTopSetting As Boolean

    ''' <summary>Toggles keep-on-top, shows it on the title bar and remembers it.</summary>
    Friend Sub ToggleKeepOnTop()
        TopMost = Not TopMost
        _chromeBar?.ShowKeepOnTopState(TopMost)
        KeepOnTopSetting = TopMost
    End Sub

End Class
End Namespace
