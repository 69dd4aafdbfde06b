Namespace CW1
''' <summary>
''' The per-user data folder of the app: %LOCALAPPDATA%\OpenShack. Every store keeps its files
''' below it.
''' </summary>
Public NotInheritable Class ClassAppDataPaths

    Public Shared Function GetRoot() As String
        Return IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "OpenShack")
    End Function

End Class
End Namespace
