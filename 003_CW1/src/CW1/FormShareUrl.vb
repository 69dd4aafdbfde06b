Namespace CW1
''' <summary>
''' Shares the Morse Chat lobby or one of its rooms: the web link that opens it, and the link's
''' QR code.
''' </summary>
Public Class FormShareUrl
    Inherits ClassRemoteControlV2FormBase

    Private Const ChatBaseUrl As String = "https://cw.morse-hub.example/cwchat/"
    Private Const QrSize As Integer = 220

    Friend WithEvents TxtUrl As TextBox
    Friend WithEvents PicQr As PictureBox
    Friend WithEvents BtnCopy As ClassRemoteControlV2RigButton
    Private _chromeBar As ClassRemoteControlV2ChromeBar

    Public Sub New()
        ClientSize = New Size(300, 372)
        StartPosition = FormStartPosition.CenterParent
        PicQr = New PictureBox With {.Location = New Point(40, 52), .Size = New Size(QrSize, QrSize), .BackColor = Color.White}
        TxtUrl = New TextBox With {.Location = New Point(12, 284), .Width = 276, .ReadOnly = True}
        BtnCopy = New ClassRemoteControlV2RigButton With {.Text = "Copy link", .Location = New Point(90, 320), .Size = New Size(120, 36)}
        Controls.AddRange(New Control() {PicQr, TxtUrl, BtnCopy})
        If Not ClassDesignerHelper.IsInDesignerHost() Then
            Sizable = False
            InitializeV2Shell()
        End If
        SetRoom("")
    End Sub

    Private Sub InitializeV2Shell()
        _chromeBar = New ClassRemoteControlV2ChromeBar() With {
            .Location = New Point(0, 0),
            .Size = New Size(ClientSize.Width, 40),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right,
            .BrandText = Text.ToUpperInvariant()
        }
        Controls.Add(_chromeBar)
        _chromeBar.BringToFront()
    End Sub

    Protected Overrides Sub OnTextChanged(e As EventArgs)
        MyBase.OnTextChanged(e)
        If _chromeBar IsNot Nothing Then _chromeBar.BrandText = Text.ToUpperInvariant()
    End Sub

    ''' <summary>The link that opens the room in the web chat; the lobby's link for no room.</summary>
    Public Shared Function BuildShareUrl(room As String) As String
        Dim name = If(room, "").Trim()
        Return ChatBaseUrl & If(name.Length = 0, "", "?channel=" & Uri.EscapeDataString(name))
    End Function

    ''' <summary>Shows the link and QR code of the room ("" for the lobby).</summary>
    Public Sub SetRoom(room As String)
        Text = If(String.IsNullOrWhiteSpace(room), "Share link", "Share room")
        TxtUrl.Text = BuildShareUrl(room)
        Dim previous = PicQr.Image
        PicQr.Image = ClassShareQrCode.Render(TxtUrl.Text, QrSize)
        previous?.Dispose()
    End Sub

    Private Sub BtnCopy_Click(sender As Object, e As EventArgs) Handles BtnCopy.Click
        Clipboard.SetText(TxtUrl.Text)
    End Sub

End Class
End Namespace
