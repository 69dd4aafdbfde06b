Namespace CW1
''' <summary>
''' Start-up rule for a program started from a network share: a UNC working directory is replaced
''' with the local app-data folder, since relative paths and child processes fail on it.
''' </summary>
Public NotInheritable Class ClassNetworkPathPolicy

    Public Shared Sub InitializeAtStartup()
        Dim current As String = Environment.CurrentDirectory
        If current.StartsWith("\\", StringComparison.Ordinal) Then
            IO.Directory.CreateDirectory(ClassAppDataPaths.GetRoot())
            Environment.CurrentDirectory = ClassAppDataPaths.GetRoot()
        End If
    End Sub

End Class
End Namespace
