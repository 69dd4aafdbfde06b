Namespace CW1
Partial Class FormContestArena

    ''' <summary>Typing in CALL while the call is keyed goes on the air live (a suffix added, a
    ''' letter put right), as far as it is not keyed yet.</summary>
    Private Sub TxtCall_LiveCallChanged(sender As Object, e As EventArgs) Handles TxtCall.TextChanged
        If _applyingAutoFields Then Return
        ActiveEngine?.UpdateLiveCall(TxtCall.Text)
    End Sub

End Class
End Namespace
