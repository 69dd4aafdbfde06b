Namespace CW1
''' <summary>
''' The TX reference text in a window of its own, to key from: the text plainly, without
''' marking. A free window that can be kept on top with its title-bar toggle, remembered for
''' the next one.
''' </summary>
Public Class FormReference
    Inherits ClassRemoteControlV2FormBase

    Friend WithEvents RichTextBoxReference As New RichTextBox With {.ReadOnly = True, .Dock = DockStyle.Fill, .BorderStyle = BorderStyle.None,
                                                                   .Font = New Font(FontFamily.GenericMonospace, 14.0F, FontStyle.Bold)}
    Private ReadOnly _chromeBar As ClassRemoteControlV2ChromeBar

    Public Sub New()
        Text = "Reference"
        ClientSize = New Size(560, 220)
        Padding = New Padding(3, 46, 3, 3)
        BackColor = ClassRemoteControlV2Theme.Surface
        RichTextBoxReference.BackColor = ClassRemoteControlV2Theme.ReadoutWell
        RichTextBoxReference.ForeColor = ClassRemoteControlV2Theme.TextPrimary
        Controls.Add(RichTextBoxReference)
        If ClassDesignerHelper.IsInDesignerHost() Then Return
        _chromeBar = New ClassRemoteControlV2ChromeBar With {
            .Location = New Point(0, 0), .Size = New Size(ClientSize.Width, 40),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right, .BrandText = "REFERENCE", .ShowActionButton = True}
        Controls.Add(_chromeBar)
        _chromeBar.BringToFront()
        AddHandler _chromeBar.ActionButtonClicked, AddressOf ToggleKeepOnTop
        AddHandler Load, Sub()
                             ClassWindowStateManager.RestoreWindowState(Me)
                             TopMost = ClassGeneralSettingsStore.TxReferenceOnTop
                             _chromeBar.ShowKeepOnTopState(TopMost)
                         End Sub
        AddHandler FormClosing, Sub() ClassWindowStateManager.SaveWindowState(Me)
    End Sub

    ''' <summary>The text to key, shown plainly.</summary>
    Public Property ReferenceText As String
        Get
            Return RichTextBoxReference.Text
        End Get
        Set(value As String)
            RichTextBoxReference.Text = If(value, "")
            RichTextBoxReference.SelectAll()
            RichTextBoxReference.SelectionColor = RichTextBoxReference.ForeColor
            RichTextBoxReference.Select(0, 0)
        End Set
    End Property

    ''' <summary>Toggles keep-on-top, shows it on the title bar and remembers it.</summary>
    Friend Sub ToggleKeepOnTop()
        TopMost = Not TopMost
        _chromeBar?.ShowKeepOnTopState(TopMost)
        ClassGeneralSettingsStore.TxReferenceOnTop = TopMost
    End Sub

End Class
End Namespace
