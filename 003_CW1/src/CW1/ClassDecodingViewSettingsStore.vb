' Persists the decoding view's mode and its two window sizes as indented camelCase JSON under the
' user's local application data folder. Each load re-reads the file. Each save reads the current
' state, changes only its own fields and writes the whole object back, so the other fields
' survive. Read and write errors are swallowed, and callers get default values instead.
Imports System.IO
Imports System.Text.Json

Namespace CW1
Public Class ClassDecodingViewSettingsStore
    Private Const FileName As String = "DecodingView.json"
    ''' <summary>
    ''' The camelCase policy stores a property such as Mode under the key "mode".
    ''' </summary>
    Private Shared ReadOnly JsonOptions As New JsonSerializerOptions With {
        .WriteIndented = True,
        .PropertyNamingPolicy = JsonNamingPolicy.CamelCase
    }

    Private Shared Function GetSettingsFilePath() As String
        ' The path is LocalApplicationData\OpenShack\REMOTECONTROL\DecodingView.json.
        Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "OpenShack", "REMOTECONTROL", FileName)
    End Function

    Private Shared Function LoadState() As ClassDecodingViewState
        Try
            Dim settingsPath = GetSettingsFilePath()
            If File.Exists(settingsPath) Then
                ' A file containing JSON null deserializes to Nothing and falls through to a fresh
                ' default state.
                Dim data = JsonSerializer.Deserialize(Of ClassDecodingViewState)(File.ReadAllText(settingsPath), JsonOptions)
                If data IsNot Nothing Then Return data
            End If
        Catch ex As Exception
            ' Ignore corrupt files and return defaults
        End Try
        Return New ClassDecodingViewState
    End Function

    Private Shared Sub WriteState(state As ClassDecodingViewState)
        Try
            Dim settingsPath = GetSettingsFilePath()
            ' The directory is created first; if it already exists, this is a no-op.
            Directory.CreateDirectory(Path.GetDirectoryName(settingsPath))
            File.WriteAllText(settingsPath, JsonSerializer.Serialize(state, JsonOptions))
        Catch ex As Exception
            ' Ignore save failures; this is only UI convenience settings
        End Try
    End Sub

    Public Shared Function LoadMode(defaultMode As Integer) As Integer
        If Not File.Exists(GetSettingsFilePath()) Then Return defaultMode
        Dim state = LoadState()
        ' defaultMode applies to a missing file or a stored negative value.
        If state.Mode < 0 Then Return defaultMode
        Return state.Mode
    End Function

    Public Shared Sub SaveMode(mode As Integer)
        ' Read-modify-write keeps the stored sizes unchanged.
        Dim state = LoadState()
        state.Mode = mode
        WriteState(state)
    End Sub

    Public Shared Function LoadSize(isText As Boolean, defaultWidth As Integer, defaultHeight As Integer) As Size
        Dim state = LoadState()
        Dim width = If(isText, state.TextWidth, state.FullWidth)
        Dim height = If(isText, state.TextHeight, state.FullHeight)
        ' A zero or negative stored value counts as unset. For example, a TextWidth of 0 with a
        ' defaultWidth of 800 gives 800.
        Return New Size(If(width > 0, width, defaultWidth), If(height > 0, height, defaultHeight))
    End Function

    Public Shared Sub SaveSize(isText As Boolean, width As Integer, height As Integer)
        Dim state = LoadState()
        If isText Then
            state.TextWidth = width
            state.TextHeight = height
        Else
            state.FullWidth = width
            state.FullHeight = height
        End If
        WriteState(state)
    End Sub

End Class
End Namespace
