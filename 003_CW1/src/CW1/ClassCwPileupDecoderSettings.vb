' Settings for the pileup decoder are stored as indented camelCase JSON in a per-user local
' application data folder. A plain settings class carries the default values. A shared store loads
' it, clamping the input gain, and falls back to a fresh default instance when the file is
' missing, null or unreadable. Saving writes the whole object back and silently discards any
' failure.
Imports System.IO
Imports System.Text.Json

Namespace CW1
Public Class CwPileupDecoderSettings
    Public Property DeviceId As String = ""
    Public Property DeviceName As String = ""
    Public Property DeviceIsLoopback As Boolean = False
    Public Property InputGain As Double = 1.0
    Public Property BandMode As String = "Auto"
    Public Property SpectrumHeight As Integer = 190
    Public Property ParkedHeight As Integer = 200
    Public Property ShowLiveLine As Boolean = True
    Public Property DialToneSigns As New Dictionary(Of String, Integer)()
End Class

Public Class ClassCwPileupDecoderSettingsStore
    ''' <summary>
    ''' Load and save share these options, so JSON property names must follow camelCase for values
    ''' to round-trip.
    ''' </summary>
    Private Shared ReadOnly JsonOptions As New JsonSerializerOptions With {.WriteIndented = True, .PropertyNamingPolicy = JsonNamingPolicy.CamelCase}

    Private Shared Function GetSettingsFilePath() As String
        Dim settingsDirectory = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "OpenShack", "pileupdecoder")
        ' Runs on every load and save, so the folder always exists before reading or writing.
        Directory.CreateDirectory(settingsDirectory)
        Return System.IO.Path.Combine(settingsDirectory, "PileupDecoderSettings.json")
    End Function

    Public Shared Function LoadSettings() As CwPileupDecoderSettings
        Try
            Dim settingsFilePath = GetSettingsFilePath()
            If File.Exists(settingsFilePath) Then
                Dim settings = JsonSerializer.Deserialize(Of CwPileupDecoderSettings)(File.ReadAllText(settingsFilePath), JsonOptions)
                If settings IsNot Nothing Then
                    ' Keeps gain within 1 to 20 even if the file was edited; for example, 0.5
                    ' becomes 1.0 and 35 becomes 20.0.
                    settings.InputGain = Math.Max(1.0, Math.Min(20.0, settings.InputGain))
                    Return settings
                End If
            End If
        Catch ex As Exception
            ' Ignore load errors
        End Try
        ' Defaults apply when the file is absent, contains JSON null, or reading or parsing
        ' throws.
        Return New CwPileupDecoderSettings()
    End Function

    Public Shared Sub SaveSettings(settings As CwPileupDecoderSettings)
        Try
            File.WriteAllText(GetSettingsFilePath(), JsonSerializer.Serialize(settings, JsonOptions))
        Catch ex As Exception
            ' Ignore save errors
        End Try
    End Sub
End Class
End Namespace
