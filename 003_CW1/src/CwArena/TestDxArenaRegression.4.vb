' Checks that the built-in QSO level list, level-id normalization and the private settings
' migration behave as the arena expects, failing through Check when any case differs.
Namespace CW1
Partial Module TestDxArenaRegression

    ''' <summary>
    ''' Covers both the public QsoLevelPreset helpers and the store's private migration, which has
    ''' no public entry point.
    ''' </summary>
    Private Sub TestLevelPresets()
        Dim levels = QsoLevelPreset.BuiltInLevels()
        Dim ids() As String = levels.Select(Function(l) l.Id).ToArray()
        Check("QSO levels are exactly Beginner and Realistic",
              ids.SequenceEqual(New String() {"beginner", "realistic"}))
        ' Retired presets quietly become Realistic.
        Check("retired intermediate level maps to Realistic", QsoLevelPreset.NormalizeLevelId("intermediate") = "realistic")
        Check("retired advanced level maps to Realistic", QsoLevelPreset.NormalizeLevelId("Advanced") = "realistic")
        ' Both an empty string and Nothing must land on Beginner, so callers can pass raw stored
        ' values unchecked.
        Check("unknown or empty level falls back to Beginner",
              QsoLevelPreset.NormalizeLevelId("") = "beginner" AndAlso
              QsoLevelPreset.NormalizeLevelId(Nothing) = "beginner")
        ' The migration is private and static, so reflection fetches it and Invoke passes Nothing
        ' as the target; it changes the settings object in place.
        Dim migrate = GetType(ClassContestArenaSettingsStore).GetMethod("NormalizeLevelPresets",
                                                                        Reflection.BindingFlags.Static Or Reflection.BindingFlags.NonPublic)
        ' Level migration points beginners at the RX view.
        Dim fresh As New ContestArenaSettings() With {.StyleId = "rst", .LevelId = "beginner", .EyeModeEnabled = False}
        migrate.Invoke(Nothing, New Object() {fresh})
        ' Passing also needs the migration to stamp LevelPresetsVersion as 1, the marker that
        ' blocks a second run.
        Check("level migration turns RX on for a Beginner QSO user", fresh.EyeModeEnabled AndAlso fresh.LevelPresetsVersion = 1)
        ' A contest user's explicit RX choice is respected.
        Dim contest As New ContestArenaSettings() With {.StyleId = "cqww", .LevelId = "beginner", .EyeModeEnabled = False}
        migrate.Invoke(Nothing, New Object() {contest})
        Check("level migration keeps a contest user's RX choice", Not contest.EyeModeEnabled)
        Dim advanced As New ContestArenaSettings() With {.StyleId = "standard", .LevelId = "advanced", .EyeModeEnabled = False}
        migrate.Invoke(Nothing, New Object() {advanced})
        Check("level migration maps Advanced to Realistic without touching RX", advanced.LevelId = "realistic" AndAlso Not advanced.EyeModeEnabled)
        ' With LevelPresetsVersion already 1, this Beginner "standard" user must be skipped, so
        ' EyeModeEnabled stays False.
        Dim ran As New ContestArenaSettings() With {.StyleId = "standard", .LevelId = "beginner", .EyeModeEnabled = False, .LevelPresetsVersion = 1}
        migrate.Invoke(Nothing, New Object() {ran})
        Check("level migration runs only once", Not ran.EyeModeEnabled)
    End Sub


End Module
End Namespace
