Imports Newtonsoft.Json

Namespace CW1
''' <summary>
''' DX Cluster window settings in %LOCALAPPDATA%\OpenShack\dxcluster.json. A missing or unreadable
''' file gives the defaults.
''' </summary>
Public NotInheritable Class ClassDXClusterSettingsStore

    Private Shared ReadOnly Property FilePath As String
        Get
            Return IO.Path.Combine(ClassAppDataPaths.GetRoot(), "dxcluster.json")
        End Get
    End Property

    Public Shared Function LoadSettings() As DXClusterSettings
        Try
            If IO.File.Exists(FilePath) Then
                Dim settings = JsonConvert.DeserializeObject(Of DXClusterSettings)(IO.File.ReadAllText(FilePath),
                    New JsonSerializerSettings With {.ObjectCreationHandling = ObjectCreationHandling.Replace})
                If settings IsNot Nothing Then
                    If settings.Servers Is Nothing Then settings.Servers = New List(Of DXClusterServer)()
                    If settings.SpotterContinents Is Nothing Then settings.SpotterContinents = New List(Of String)()
                    Return settings
                End If
            End If
        Catch
        End Try
        Return New DXClusterSettings()
    End Function

    Public Shared Sub SaveSettings(settings As DXClusterSettings)
        Try
            IO.Directory.CreateDirectory(ClassAppDataPaths.GetRoot())
            IO.File.WriteAllText(FilePath, JsonConvert.SerializeObject(settings, Formatting.Indented))
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' The servers every user gets: the OpenShack spot feed, when the backend profile names one.
    ''' Fresh objects each call, so the window may change them.
    ''' </summary>
    Public Shared Function GetPredefinedServers() As List(Of DXClusterServer)
        Dim servers As New List(Of DXClusterServer)()
        Dim feedUrl As String = ClassBackendProfileProvider.GetEffectiveProfile().SpotFeedUrl
        If Not String.IsNullOrWhiteSpace(feedUrl) Then
            servers.Add(New DXClusterServer With {.Name = "OpenShack Spot Feed", .FeedUrl = feedUrl})
        End If
        Return servers
    End Function

End Class
End Namespace
