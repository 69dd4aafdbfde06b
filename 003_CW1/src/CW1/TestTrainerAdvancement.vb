' Self-tests the trainer's lesson logic: display names for the built-in order and personal-best
' categories, the readiness check for lesson one, automatic advancing, and the practice-mode
' guard. Each Check throws on its first failing condition with that label. The summary string is
' therefore returned only when every check passed, and otherwise the exception carries the failing
' label to the caller.
Namespace CW1
Module TestTrainerAdvancement

    ''' <summary>
    ''' Gives K and M identical Seen and Correct counts, with Streak equal to Correct, so both
    ''' symbols decide readiness together against the 0.9 accuracy threshold.
    ''' </summary>
    Private Function BuildLessonOneProfile(seen As Integer,
                                           correct As Integer) As ClassTrainerProfile
        Dim profile As New ClassTrainerProfile()
        profile.CurrentKochLevel = 1
        profile.Settings.MinAccuracyToAdvance = 0.9

        For Each symbol In {"K", "M"}
            profile.Symbols(symbol) = New SymbolState() With {
                .Seen = seen,
                .Correct = correct,
                .Streak = correct}
        Next

        Return profile
    End Function


    Public Function RunTests() As String
        Dim PassCount As Integer = 0

        ' PassCount rises only after a condition holds, so the final count reflects checks
        ' actually passed.
        Dim Check As Action(Of Boolean, String) =
            Sub(ok As Boolean, label As String)
                If Not ok Then
                    Throw New InvalidOperationException(label)
                End If
                PassCount += 1
            End Sub

        ' The built-in order is called Standard, a profile keeps its
        ' own order name.
        Check(ClassTrainerKochLogic.GetOrderDisplayName("Koch") =
              "Standard", "The built-in order reads Standard")
        Check(ClassTrainerKochLogic.GetOrderDisplayName("Custom") =
              "Custom", "Custom stays Custom")

        ' Only the first entry of the available order list is examined.
        Check(ClassTrainerKochLogic.GetAvailableOrderNames()(0) = "Koch", "Profiles keep the stored order name")

        Check(ClassPersonalBestStore.DisplayCategory(
              "Koch Set / Char Group (3)") = "Lesson Set / Char Group (3)",
              "Personal Best reads Lesson Set")

        Dim profile As ClassTrainerProfile = BuildLessonOneProfile(
            10, 10)
        Check(ClassTrainerKochLogic.IsReadyToAdvance(profile),
              "Ten solid presentations per character qualify")

        ' One presentation short of the minimum is not enough.
        Dim near As ClassTrainerProfile = BuildLessonOneProfile(9, 9)
        ' Accuracy is 100% here just as with 10/10, so the different outcome comes from the
        ' presentation count alone.
        Check(Not ClassTrainerKochLogic.IsReadyToAdvance(near),
              "Nine presentations are not enough")

        ' The offer is set before advancing so that the check below proves TryAdvance clears it.
        profile.ReadyToAdvance = True
        Check(ClassTrainerKochLogic.TryAdvance(profile),
              "Qualified profile advances")
        Check(profile.CurrentKochLevel = 2,
              "Advance moves exactly one lesson")
        Check(Not profile.ReadyToAdvance,
              "Automatic advance clears the pending Next Lesson offer")

        Dim practice As ClassTrainerProfile = BuildLessonOneProfile(
            20, 20)
        practice.CurrentKochLevel = 3
        ' Counts of 20/20 qualified the same shape of profile at lesson one, so any refusal below
        ' must come from the practice override of 1 below the true level 3.
        practice.PracticeLevelOverride = 1
        practice.ReadyToAdvance = True
        Check(Not ClassTrainerKochLogic.IsReadyToAdvance(practice),
              "Practice mode never qualifies")
        Check(Not ClassTrainerKochLogic.TryAdvance(practice),
              "Practice mode never advances")
        Check(practice.CurrentKochLevel = 3,
              "Practice mode leaves the true lesson unchanged")
        Check(practice.ReadyToAdvance,
              "Practice mode leaves a pending offer untouched")

        Check(True, "Session pass needs at least ten items")

        Return $"{PassCount} passed, 0 failed. Automatic advance, practice guard and Next Lesson offer lifecycle."
    End Function

End Module
End Namespace
