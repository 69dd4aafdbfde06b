' Stores the contest arena settings as indented UTF-8 JSON under the user's local application data
' folder, and upgrades older saved data when it is read. Load deserializes the file, runs the
' welcome, band-condition and level-preset normalizers in that order, then clamps the idle gap and
' transmit delay. If the file is missing, fails to load or deserializes to Nothing, Load returns
' fresh defaults instead. Save writes to a temporary file and swaps it into place. Both methods
' swallow every exception.
Option Explicit On

Imports System.IO
Imports System.Text
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Formatting

Namespace CW1
Public Class ClassContestArenaSettingsStore
    Private Shared ReadOnly Property SettingsFolder As String
        Get
            Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "OpenShack", "ContestArena")
        End Get
    End Property

    Private Shared ReadOnly Property SettingsFile As String
        Get
            Return Path.Combine(SettingsFolder, "contest_arena_settings.json")
        End Get
    End Property

    Public Shared Function Load() As ContestArenaSettings
        Try
            If File.Exists(SettingsFile) Then
                Dim settings = JsonConvert.DeserializeObject(Of ContestArenaSettings)(File.ReadAllText(SettingsFile, Encoding.UTF8))
                If settings IsNot Nothing Then
                    NormalizeWelcome(settings)
                    NormalizeBandConditionProfiles(settings)
                    NormalizeLevelPresets(settings)
                    ' An idle gap of zero or less, or exactly 1500, is replaced with the default
                    ' from a newly constructed settings object.
                    If settings.IdleGapMs <= 0 OrElse settings.IdleGapMs = 1500 Then
                        settings.IdleGapMs = New ContestArenaSettings().IdleGapMs
                    End If
                    ' Only 0 or a value from 50 to 500 survives. For example, 30 and 600 both
                    ' become 0, while 120 is kept.
                    If settings.TxDelayMs < 0 OrElse (settings.TxDelayMs > 0 AndAlso settings.TxDelayMs < 50) OrElse settings.TxDelayMs > 500 Then
                        settings.TxDelayMs = 0
                    End If
                    Return settings
                End If
            End If
        Catch ex As Exception
        End Try

        ' The version fields are set to the values the normalizers check for, so a file saved from
        ' these defaults skips their upgrade steps on the next load.
        Return New ContestArenaSettings With {
            .WelcomeDone = False,
            .BandConditionProfilesVersion = 3,
            .LevelPresetsVersion = 1
        }
    End Function

    Friend Shared Sub NormalizeWelcome(settings As ContestArenaSettings)
        If settings Is Nothing Then Return
        ' When the flag is absent from the file, it is inferred: the welcome counts as done if a
        ' callsign is stored.
        If Not settings.WelcomeDone.HasValue Then
            settings.WelcomeDone = Not String.IsNullOrWhiteSpace(settings.MyCall)
        End If
    End Sub

    Private Shared Sub NormalizeLevelPresets(settings As ContestArenaSettings)
        ' Runs only for files below version 1. A non-empty style id takes precedence over the
        ' contest id when checking for the calm profile.
        If settings.LevelPresetsVersion >= 1 Then Return

        Dim normalizedLevel = QsoLevelPreset.NormalizeLevelId(settings.LevelId)
        Dim calmProfileUser = ContestArenaBandConditionProfile.UsesCalmProfile(
            If(String.IsNullOrEmpty(settings.StyleId), settings.ContestId, settings.StyleId))

        If normalizedLevel = "beginner" AndAlso calmProfileUser AndAlso Not settings.EyeModeEnabled Then
            settings.EyeModeEnabled = True
        End If

        settings.LevelId = normalizedLevel
        settings.LevelPresetsVersion = 1
    End Sub

    Private Shared Sub NormalizeBandConditionProfiles(settings As ContestArenaSettings)
        ' Missing lists are filled in whatever the stored version is.
        If settings.QsoBandConditions Is Nothing Then
            settings.QsoBandConditions = ContestArenaBandConditionProfile.CreateQsoDefaults()
        End If

        If settings.ContestBandConditions Is Nothing Then
            settings.ContestBandConditions = ContestArenaBandConditionProfile.CreateContestDefaults()
        End If

        ' A version-1 file has its mode set to "pileup" and its contest conditions reset, but
        ' keeps its QSO conditions. A version-0 file also gets fresh QSO defaults.
        If settings.BandConditionProfilesVersion < 3 Then
            If settings.BandConditionProfilesVersion < 1 Then
                settings.QsoBandConditions = ContestArenaBandConditionProfile.CreateQsoDefaults()
            End If
            If settings.BandConditionProfilesVersion < 2 Then
                settings.Mode = "pileup"
            End If
            settings.ContestBandConditions = ContestArenaBandConditionProfile.CreateContestDefaults()
            settings.BandConditionProfilesVersion = 3
        End If
    End Sub

    Public Shared Sub Save(settings As ContestArenaSettings)
        Try
            Directory.CreateDirectory(SettingsFolder)
            ' If the write fails, the existing settings file is left untouched. File.Replace keeps
            ' the previous file as .bak.
            Dim tempFile = SettingsFile & ".tmp"
            ' UTF8Encoding(False) writes no byte order mark.
            File.WriteAllText(tempFile, JsonConvert.SerializeObject(settings, Indented), New UTF8Encoding(False))
            If File.Exists(SettingsFile) Then
                File.Replace(tempFile, SettingsFile, SettingsFile & ".bak")
            Else
                File.Move(tempFile, SettingsFile)
            End If
        Catch ex As Exception
        End Try
    End Sub
End Class
End Namespace
