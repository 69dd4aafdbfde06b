Namespace CW1
''' <summary>The games beside the trainer: Balloon Burst and CW Summit, the summit playing through
''' the trainer's Box connection. Built once the games are (they wait for the kit's leaderboard link).</summary>
Partial Public Class FormAdvancedTrainer

    Private Sub BtnGame_Click(sender As Object, e As EventArgs) Handles BtnGame.Click
        Dim game As New FormMorseGame()
        game.Show()
    End Sub

    Private Sub BtnGameSummit_Click(sender As Object, e As EventArgs) Handles BtnGameSummit.Click
        Dim summit As New FormCwSummit(_boxConnection)
        summit.Show()
    End Sub

End Class
End Namespace
