Namespace CW1
''' <summary>The Alphabet: every letter, digit and sign as a card with its Morse pattern; a click
''' on a card plays it.</summary>
Public Class FormMorseAlphabet
    Inherits ClassRemoteControlV2FormBase

    Private Const Characters As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789.,?/="
    Private Const Wpm As Integer = 20

    Private ReadOnly _player As New ClassMorsePlayer()
    Friend ReadOnly PnlCards As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .AutoScroll = True, .Padding = New Padding(12, 52, 12, 12)}

    Public Sub New()
        Text = "The Alphabet"
        ClientSize = New Size(760, 560)
        BackColor = ClassRemoteControlV2Theme.Surface
        Controls.Add(PnlCards)
        For Each c In Characters
            Dim card As New ClassRemoteControlV2RigButton With {
                .Caption = c.ToString(), .SubCaption = ClassTrainerTxDecoder.GetPattern(c),
                .Size = New Size(78, 62), .Margin = New Padding(4), .Tag = c}
            AddHandler card.Click, AddressOf Card_Click
            PnlCards.Controls.Add(card)
        Next
        If Not ClassDesignerHelper.IsInDesignerHost() Then
            Dim chromeBar As New ClassRemoteControlV2ChromeBar With {
                .Location = New Point(0, 0), .Size = New Size(ClientSize.Width, 40),
                .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right, .BrandText = "THE ALPHABET"}
            Controls.Add(chromeBar)
            chromeBar.BringToFront()
        End If
    End Sub

    Friend ReadOnly Property Player As ClassMorsePlayer
        Get
            Return _player
        End Get
    End Property

    Private Async Sub Card_Click(sender As Object, e As EventArgs)
        Await PlayCardAsync(CChar(DirectCast(sender, Control).Tag))
    End Sub

    ''' <summary>Plays one character at the trainer's speed, stopping the one before.</summary>
    Friend Async Function PlayCardAsync(c As Char) As Task
        _player.StopPlayback()
        Try
            Await _player.PlayTextAsync(c.ToString(), Wpm, -1, False)
        Catch ex As Exception
            ' No sound device: the card simply stays silent.
        End Try
    End Function

    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        _player.StopPlayback()
        MyBase.OnFormClosing(e)
    End Sub

End Class
End Namespace
