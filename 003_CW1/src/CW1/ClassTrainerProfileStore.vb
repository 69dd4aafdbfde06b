Imports System.Text.Json

Namespace CW1
''' <summary>Trainer profiles, one JSON file per profile id in %LOCALAPPDATA%\OpenShack\Trainer.</summary>
Public NotInheritable Class ClassTrainerProfileStore

    Private Shared ReadOnly JsonOptions As New JsonSerializerOptions With {.WriteIndented = True}

    Private Shared Function GetProfilePath(profileId As String) As String
        Dim safeId As String = String.Concat(If(profileId, "default").Select(Function(c) If(IO.Path.GetInvalidFileNameChars().Contains(c), "_"c, c)))
        Return IO.Path.Combine(ClassAppDataPaths.GetRoot(), "Trainer", "profile-" & safeId & ".json")
    End Function

    ''' <summary>The saved profile, or a new one when there is none or it cannot be read.</summary>
    Public Shared Function Load(profileId As String) As ClassTrainerProfile
        Try
            Dim path = GetProfilePath(profileId)
            If IO.File.Exists(path) Then
                Dim profile = JsonSerializer.Deserialize(Of ClassTrainerProfile)(IO.File.ReadAllText(path), JsonOptions)
                If profile IsNot Nothing Then Return profile
            End If
        Catch
        End Try
        Return New ClassTrainerProfile With {.Id = If(profileId, "default")}
    End Function

    ''' <summary>Writes the profile through a temporary file, so a failed write keeps the old one.</summary>
    Public Shared Sub Save(profile As ClassTrainerProfile)
        If profile Is Nothing Then Return
        Try
            Dim target = GetProfilePath(profile.Id)
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(target))
            IO.File.WriteAllText(target & ".tmp", JsonSerializer.Serialize(profile, JsonOptions))
            If IO.File.Exists(target) Then IO.File.Delete(target)
            IO.File.Move(target & ".tmp", target)
        Catch
        End Try
    End Sub

End Class
End Namespace
