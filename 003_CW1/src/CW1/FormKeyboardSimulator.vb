Namespace CW1
''' <summary>
''' Keyboard Simulator: text typed on the keyboard is keyed as CW, word by word as it is typed
''' (each space sends the word before it) or all at once with Enter, through the OpenShack Box
''' when one is connected and on the sound card otherwise.
''' </summary>
Public Class FormKeyboardSimulator
    Inherits ClassRemoteControlV2FormBase

    Private ReadOnly _player As New ClassMorsePlayer()
    Private ReadOnly _queue As New Queue(Of String)
    Private _sending As Boolean
    Private _box As ClassTrainerBoxConnection

    Friend ReadOnly TxtType As New TextBox With {.Location = New Point(16, 56), .Size = New Size(528, 28), .CharacterCasing = CharacterCasing.Upper, .Font = New Font(FontFamily.GenericMonospace, 12.0F)}
    Friend ReadOnly NudWpm As New NumericUpDown With {.Minimum = 5, .Maximum = 60, .Value = 20, .Location = New Point(16, 96), .Width = 70}
    Friend ReadOnly BtnConnect As New Button With {.Text = "Connect Box", .Location = New Point(100, 94), .Width = 110}
    Friend ReadOnly LblSent As New Label With {.Location = New Point(16, 132), .Size = New Size(528, 80)}

    Public Sub New()
        Text = "Keyboard Simulator"
        ClientSize = New Size(560, 220)
        BackColor = ClassRemoteControlV2Theme.Surface
        LblSent.ForeColor = ClassRemoteControlV2Theme.TextPrimary
        Controls.AddRange(New Control() {TxtType, NudWpm, BtnConnect, LblSent})
        AddHandler TxtType.KeyPress, AddressOf TxtType_KeyPress
        AddHandler BtnConnect.Click, AddressOf BtnConnect_Click
        If ClassDesignerHelper.IsInDesignerHost() Then Return
        Dim chromeBar As New ClassRemoteControlV2ChromeBar With {
            .Location = New Point(0, 0), .Size = New Size(ClientSize.Width, 40),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right, .BrandText = "KEYBOARD SIMULATOR"}
        Controls.Add(chromeBar)
    End Sub

    Private Async Sub BtnConnect_Click(sender As Object, e As EventArgs)
        _box?.Dispose()
        _box = New ClassTrainerBoxConnection()
        Try
            If ClassGeneralSettingsStore.HardwareConnectThroughNetwork Then
                Await _box.ConnectNetworkAsync(ClassGeneralSettingsStore.HardwareIPAddress)
            Else
                _box.ConnectSerial(CStr(ClassGeneralSettingsStore.ComboBoxLocalKeyerComPort))
            End If
        Catch ex As Exception
            LblSent.Text = "The OpenShack Box cannot be reached; sending on the sound card."
        End Try
    End Sub

    ''' <summary>A space sends the word typed before it; Enter sends what is left.</summary>
    Private Sub TxtType_KeyPress(sender As Object, e As KeyPressEventArgs)
        If e.KeyChar <> " "c AndAlso e.KeyChar <> ChrW(Keys.Enter) Then Return
        If e.KeyChar = ChrW(Keys.Enter) Then e.Handled = True
        Dim words = TxtType.Text.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        ' After a space the last word has gone out already.
        Dim sent = TxtType.Text.EndsWith(" ")
        If e.KeyChar = ChrW(Keys.Enter) Then TxtType.Clear()
        If words.Length = 0 OrElse sent Then Return
        Send(words(words.Length - 1))
    End Sub

    ''' <summary>Queues the text for keying; words go out one after the other.</summary>
    Friend Async Sub Send(text As String)
        _queue.Enqueue(text.ToUpperInvariant())
        If _sending Then Return
        _sending = True
        Try
            While _queue.Count > 0
                Dim word = _queue.Dequeue()
                LblSent.Text = (LblSent.Text & " " & word).Trim()
                Dim wpm = CInt(NudWpm.Value)
                If _box IsNot Nothing AndAlso _box.IsConnected Then
                    Await _box.AnnounceAsync(word & " ", wpm, wpm, 600)
                    Await Task.Delay(ClassMorsePlayer.EstimateBoxPlaybackDurationMs(word & " ", wpm))
                Else
                    Await _player.PlayTextAsync(word & " ", wpm, -1, False)
                End If
            End While
        Catch ex As Exception
            LblSent.Text = "Sending failed: " & ex.Message
        Finally
            _sending = False
        End Try
    End Sub

    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        _queue.Clear()
        _player.StopPlayback()
        _box?.Dispose()
        _box = Nothing
        MyBase.OnFormClosing(e)
    End Sub

End Class
End Namespace
