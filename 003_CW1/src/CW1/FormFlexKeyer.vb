Namespace CW1
''' <summary>
''' Keys a FlexRadio on the network from this computer: the radio's address and control port
''' (CW Link's FlexRadio settings), typed text sent as CW, and PTT.
''' </summary>
Public Class FormFlexKeyer
    Inherits ClassRemoteControlV2FormBase

    Private ReadOnly _settings As New ClassCwLinkFlexKeyerSettings()
    Private _flex As ClassFlexKeyerService
    Private _pttOn As Boolean

    Private ReadOnly TxtHost As New TextBox() With {.Location = New Point(130, 52), .Width = 180}
    Private ReadOnly TxtPort As New TextBox() With {.Location = New Point(320, 52), .Width = 60}
    Private WithEvents BtnConnect As New ClassRemoteControlV2RigButton() With {.Location = New Point(390, 50), .Size = New Size(100, 28), .Text = "Connect"}
    Private ReadOnly TxtSend As New TextBox() With {.Location = New Point(12, 90), .Width = 368}
    Private WithEvents BtnSend As New ClassRemoteControlV2RigButton() With {.Location = New Point(390, 88), .Size = New Size(100, 28), .Text = "Send"}
    Private WithEvents BtnPtt As New ClassRemoteControlV2RigButton() With {.Location = New Point(390, 124), .Size = New Size(100, 28), .Text = "PTT"}
    Private ReadOnly LblState As New Label() With {.Location = New Point(12, 128), .Size = New Size(368, 40), .Text = "Not connected."}

    Public Sub New()
        Text = "Flex Keyer"
        ClientSize = New Size(504, 180)
        Dim chromeBar As New ClassRemoteControlV2ChromeBar() With {
            .Location = New Point(0, 0), .Size = New Size(ClientSize.Width, 40),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right, .BrandText = "FLEX KEYER"}
        Controls.AddRange({chromeBar, New Label() With {.Location = New Point(12, 55), .AutoSize = True, .Text = "FlexRadio address:"},
                           TxtHost, TxtPort, BtnConnect, TxtSend, BtnSend, BtnPtt, LblState})
        TxtHost.Text = _settings.FlexHost
        TxtPort.Text = _settings.FlexPort.ToString()
    End Sub

    Private Async Sub BtnConnect_Click(sender As Object, e As EventArgs) Handles BtnConnect.Click
        If _flex IsNot Nothing Then
            _flex.Dispose()
            _flex = Nothing
            BtnConnect.Text = "Connect"
            LblState.Text = "Not connected."
            Return
        End If
        _settings.FlexHost = TxtHost.Text
        Integer.TryParse(TxtPort.Text, _settings.FlexPort)
        _settings.Normalize()
        Dim flex As New ClassFlexKeyerService(_settings.FlexHost, _settings.FlexPort)
        Dim err = Await flex.ConnectAsync()
        If err <> "" Then
            LblState.Text = err
            Return
        End If
        _flex = flex
        BtnConnect.Text = "Disconnect"
        LblState.Text = "Connected to the FlexRadio at " & flex.Endpoint & "."
    End Sub

    Private Async Sub BtnSend_Click(sender As Object, e As EventArgs) Handles BtnSend.Click
        If _flex Is Nothing OrElse TxtSend.Text.Trim() = "" Then Return
        Await _flex.SendTextAsync(TxtSend.Text.Trim().ToUpperInvariant())
        TxtSend.Clear()
    End Sub

    Private Async Sub BtnPtt_Click(sender As Object, e As EventArgs) Handles BtnPtt.Click
        If _flex Is Nothing Then Return
        _pttOn = Not _pttOn
        Await _flex.SetPttAsync(_pttOn)
        BtnPtt.Text = If(_pttOn, "PTT off", "PTT")
    End Sub

    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        _flex?.Dispose()
        MyBase.OnFormClosed(e)
    End Sub

End Class
End Namespace
