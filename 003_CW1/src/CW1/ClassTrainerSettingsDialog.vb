Namespace CW1
''' <summary>The trainer's settings (audio, tone, session length, feedback, keying) in a grid,
''' for both trainers; saved when the dialog closes.</summary>
Friend NotInheritable Class ClassTrainerSettingsDialog

    Private Sub New()
    End Sub

    ''' <summary>Shows the profile's settings and saves them; False, showing nothing, without a
    ''' profile or while a session runs.</summary>
    Public Shared Function Edit(owner As IWin32Window, engine As ClassTrainerEngine) As Boolean
        If engine.Profile Is Nothing OrElse engine.IsRunning Then Return False
        Using dialog As New Form With {.Text = "Trainer settings", .ClientSize = New Size(420, 520), .StartPosition = FormStartPosition.CenterParent}
            dialog.Controls.Add(New PropertyGrid With {.Dock = DockStyle.Fill, .SelectedObject = engine.Profile.Settings})
            dialog.ShowDialog(owner)
        End Using
        engine.RefreshAudioSource()
        ClassTrainerProfileStore.Save(engine.Profile)
        Return True
    End Function

End Class
End Namespace
