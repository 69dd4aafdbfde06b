Imports Newtonsoft.Json

Namespace CW1
''' <summary>
''' The Audio Decoder window's view: mode, collapsed settings panel and text-only size, in
''' %LOCALAPPDATA%\OpenShack\AudioDecoderView.json. Read failures give defaults; write failures
''' are ignored.
''' </summary>
Public NotInheritable Class ClassAudioDecoderViewSettingsStore

    Private Class ViewState
        Public Property Mode As Integer = -1
        Public Property SettingsCollapsed As Boolean
        Public Property TextWidth As Integer
        Public Property TextHeight As Integer
    End Class

    Private Shared ReadOnly Property FilePath As String
        Get
            Return IO.Path.Combine(ClassAppDataPaths.GetRoot(), "AudioDecoderView.json")
        End Get
    End Property

    Private Shared Function LoadState() As ViewState
        Try
            If IO.File.Exists(FilePath) Then
                Dim state = JsonConvert.DeserializeObject(Of ViewState)(IO.File.ReadAllText(FilePath))
                If state IsNot Nothing Then Return state
            End If
        Catch
        End Try
        Return New ViewState()
    End Function

    Private Shared Sub WriteState(state As ViewState)
        Try
            IO.Directory.CreateDirectory(ClassAppDataPaths.GetRoot())
            IO.File.WriteAllText(FilePath, JsonConvert.SerializeObject(state, Formatting.Indented))
        Catch
        End Try
    End Sub

    Public Shared Function LoadMode(defaultMode As Integer) As Integer
        Dim state = LoadState()
        Return If(state.Mode < 0, defaultMode, state.Mode)
    End Function

    Public Shared Function LoadSettingsCollapsed() As Boolean
        Return LoadState().SettingsCollapsed
    End Function

    Public Shared Sub SaveSettingsCollapsed(collapsed As Boolean)
        Dim state = LoadState()
        state.SettingsCollapsed = collapsed
        WriteState(state)
    End Sub

    Public Shared Sub SaveTextSize(width As Integer, height As Integer)
        Dim state = LoadState()
        state.TextWidth = width
        state.TextHeight = height
        WriteState(state)
    End Sub

End Class
End Namespace
