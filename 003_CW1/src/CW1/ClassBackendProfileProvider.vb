Imports Newtonsoft.Json

Namespace CW1
''' <summary>
''' Where the app's online services live. The built-in profile names no server, so every online
''' feature reports its server as unreachable; with the Custom servers setting on
''' (ClassGeneralSettingsStore.UseCustomServers), the profile is read from
''' %LOCALAPPDATA%\OpenShack\backend-override.json, whose keys are the property names of
''' ClassBackendProfile. The result is cached until InvalidateCache.
''' </summary>
Public Class ClassBackendProfileProvider

    Public Class ClassBackendProfile
        Public Property SupabaseUrl As String = ""
        Public Property SupabaseAnonKey As String = ""
        ''' <summary>Base address of the licence server, e.g. http://127.0.0.1:8477/.</summary>
        Public Property LicenseServerUrl As String = ""
        ''' <summary>Base address of the version/news server that the home screen asks.</summary>
        Public Property NotifyServerUrl As String = ""
        ''' <summary>Address of the OpenShack DX spot feed that the DX Cluster window lists first.</summary>
        Public Property SpotFeedUrl As String = ""
        Public Property ResolvedRegion As String = ""
        ''' <summary>ICE server URLs (stun:/turn:) for remote sessions.</summary>
        Public Property PreparedIceServers As New List(Of String)()
        ''' <summary>True only for a profile fetched from a bootstrap service; a file profile is not.</summary>
        <JsonIgnore>
        Public Property FromBootstrap As Boolean
    End Class

    Private Shared ReadOnly _sync As New Object()
    Private Shared _cached As ClassBackendProfile

    Public Shared Function GetUserOverrideProfilePath() As String
        Return IO.Path.Combine(ClassAppDataPaths.GetRoot(), "backend-override.json")
    End Function

    Public Shared Sub InvalidateCache()
        SyncLock _sync
            _cached = Nothing
        End SyncLock
    End Sub

    Public Shared Function GetEffectiveProfile() As ClassBackendProfile
        SyncLock _sync
            If _cached Is Nothing Then _cached = LoadProfile()
            Return _cached
        End SyncLock
    End Function

    Private Shared Function LoadProfile() As ClassBackendProfile
        If ClassGeneralSettingsStore.UseCustomServers Then
            Try
                Dim profile = JsonConvert.DeserializeObject(Of ClassBackendProfile)(IO.File.ReadAllText(GetUserOverrideProfilePath()))
                If profile IsNot Nothing Then Return profile
            Catch
                ' A missing or unreadable override falls back to the built-in profile.
            End Try
        End If
        Return New ClassBackendProfile()
    End Function

End Class
End Namespace
