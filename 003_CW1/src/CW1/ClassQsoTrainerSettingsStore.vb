Imports Newtonsoft.Json

Namespace CW1
''' <summary>
''' Persists QsoTrainerSettings to %LOCALAPPDATA%\OpenShack\QsoTrainer\qso_trainer_settings.json.
''' </summary>
Public Class ClassQsoTrainerSettingsStore

    Private Shared ReadOnly Property SettingsFolder As String
        Get
            Return System.IO.Path.Combine(
                Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
                "OpenShack", "QsoTrainer")
        End Get
    End Property

    Private Shared ReadOnly Property SettingsFile As String
        Get
            Return System.IO.Path.Combine(SettingsFolder, "qso_trainer_settings.json")
        End Get
    End Property

    ''' <summary>True when a saved settings file already exists on disk.</summary>
    Public Shared ReadOnly Property HasStoredSettings As Boolean
        Get
            Try
                ' Any failure resolving the path or checking the file reads as no stored settings.
                Return IO.File.Exists(SettingsFile)
            Catch
                Return False
            End Try
        End Get
    End Property

    ''' <summary>Read the settings file from disk.  Returns default instance on any failure.</summary>
    Public Shared Function Load() As QsoTrainerSettings
        Try
            If IO.File.Exists(SettingsFile) Then
                Dim obj = JsonConvert.DeserializeObject(Of QsoTrainerSettings)(IO.File.ReadAllText(SettingsFile, System.Text.Encoding.UTF8))
                ' An empty file deserializes to Nothing and falls through to the defaults.
                If obj IsNot Nothing Then
                    ' Upgrade batch defaults added since this file was written.
                    If obj.NormalizeMacroDefaults() Then Save(obj)
                    Return obj
                End If
            End If
        Catch ex As Exception
            Debug.WriteLine("Load qso_trainer_settings failed: " & ex.Message)
        End Try
        ' A fresh file skips the version 1 batch.
        Return New QsoTrainerSettings With {.MacroDefaultsVersion = 1}
    End Function

    ''' <summary>Write settings to disk atomically via a .tmp file + File.Replace.</summary>
    Public Shared Sub Save(ByVal settings As QsoTrainerSettings)
        Try
            IO.Directory.CreateDirectory(SettingsFolder)
            Dim tmpFile = SettingsFile & ".tmp"
            IO.File.WriteAllText(tmpFile, JsonConvert.SerializeObject(settings, Formatting.Indented), New System.Text.UTF8Encoding(False))
            If IO.File.Exists(SettingsFile) Then
                ' The old file is kept as .bak and the target is swapped whole, so a failed write
                ' leaves the previous settings readable.
                IO.File.Replace(tmpFile, SettingsFile, SettingsFile & ".bak")
            Else
                ' File.Replace needs an existing destination, so the first save moves the temp
                ' file instead.
                IO.File.Move(tmpFile, SettingsFile)
            End If
        Catch ex As Exception
            Debug.WriteLine("Save qso_trainer_settings failed: " & ex.Message)
        End Try
    End Sub

End Class
End Namespace
