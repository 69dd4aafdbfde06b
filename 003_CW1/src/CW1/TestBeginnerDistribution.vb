' Tests the selector's balancing rules and the engine's prompt mix, and throws on the first failed
' expectation, so the returned summary always reports zero failures. The check delegate counts
' passes through the captured passed variable. Small letter sets are sampled under constant and
' pseudo-random sources. A focused drill is compared before and after Reset, and engine sessions
' run at several group sizes. Every sequence is also screened for three identical characters in a
' row.
Option Strict On
Option Explicit On

Namespace CW1

Friend Module TestBeginnerDistribution
    Friend Function RunTests() As String
        Dim passed As Integer = 0
        Dim check As Action(Of Boolean, String) = Sub(ok, label)
                                                      If Not ok Then Throw New InvalidOperationException(label)
                                                      passed += 1
                                                  End Sub

        For Each letters In {"KM", "ABC", "ABCDE"}
            For Each seed In {"low", "high", "seeded"}
                Dim profile = MakeProfile(letters)
                Dim selector As New ClassTrainerSessionSelector(MakeRandom(seed))
                ' 300 picks are made with no recent list. Each letter must come within 3 of an
                ' even share, for example 150 for KM or 60 for ABCDE, even when the random source
                ' is pinned at 0 or just under 1.
                Dim picks = Enumerable.Range(0, 300).Select(Function(i) selector.SelectNext(profile, Nothing)).ToArray
                For Each letter In letters
                    Dim expected As Double = 300.0 / letters.Length
                    check(Math.Abs(picks.Count(Function(p) p = letter) - expected) <= 3, "Small equal set stays close to its fair share: " & letters)
                Next
                NoTriples(picks, check)
            Next
        Next

        Dim fullProfile = MakeProfile("ABCDE")
        ' A source fixed at 0.0 makes the drill depend only on selector state, which is why the
        ' sequence after Reset is expected to match exactly.
        Dim selectorWithRecency As New ClassTrainerSessionSelector(Function() 0.0)
        ' Z is not in the lesson, so only A and B can be weak. The checks expect 30 of 60 picks,
        ' split 15 and 15, with C, D and E within 2 of each other.
        Dim recentPrompts As New List(Of Char) From {"A"c, "B"c, "Z"c, "B"c}
        Dim focusedDrill = Enumerable.Range(0, 60).Select(Function(i) selectorWithRecency.SelectDrill(fullProfile, recentPrompts)).ToArray
        check(focusedDrill.All(Function(c) "ABCDE".Contains(c)), "Inactive Z excluded")
        check(focusedDrill.Count(Function(c) "AB".Contains(c)) = 30, "Half of the whole drill is weak")
        check(focusedDrill.Count(Function(c) c = "A"c) = 15 AndAlso focusedDrill.Count(Function(c) c = "B"c) = 15, "Weak characters rotate")
        Dim focusedContexts = "CDE".Select(Function(c) focusedDrill.Count(Function(d) d = c)).ToArray
        check(focusedContexts.Max - focusedContexts.Min <= 2, "Context remains varied")
        selectorWithRecency.Reset()
        Dim freshDrill = Enumerable.Range(0, 60).Select(Function(i) selectorWithRecency.SelectDrill(fullProfile, recentPrompts)).ToArray
        check(focusedDrill.SequenceEqual(freshDrill), "New session resets all distribution state")

        NoTriples(focusedDrill, check)
        NoTriples(Enumerable.Range(0, 60).Select(Function(i) selectorWithRecency.SelectDrill(fullProfile, New List(Of Char) From {"A"c, "B"c, "C"c, "D"c, "E"c})).ToArray, check)

        ' A weak list holding only an inactive letter must not pull selection outside the lesson.
        Dim invalidWeakPoolDrill = Enumerable.Range(0, 20).Select(Function(i) selectorWithRecency.SelectDrill(fullProfile, New List(Of Char) From {"Z"c})).ToArray
        check(invalidWeakPoolDrill.All(Function(c) "ABCDE".Contains(c)), "Invalid weak pool falls back inside active lesson")

        For Each groupSize In {1, 2, 5}
            Dim engine As New ClassTrainerEngine
            Try
                Dim profile = MakeProfile("KM")
                profile.Settings.NumberOfCharacters = groupSize
                profile.Settings.KeyingEnabled = False
                ' Finally runs Cleanup even when a check throws partway through the session.
                engine.Initialize(profile)
                engine.SeedDecoderFromWpm(20)
                engine.DrillCharacters = New List(Of Char) From {"M"c}
                engine.StartSession()
                Dim prompts As New List(Of Char)
                For item = 1 To 40
                    prompts.AddRange(engine.CurrentPrompt.Text)
                    engine.NextItem()
                Next
                Dim expectedLength = 40 * groupSize
                check(prompts.Count = expectedLength, "Prompt length retained")
                ' (count - 1) / 2 leaves room for one leading calibration character, so with group
                ' size 1 the 40 characters should hold 19 or 20 Ms.
                check(Math.Abs(prompts.Where(Function(c) c = "M"c).Count - (prompts.Count - 1) / 2.0) <= 0.5, "Single/grouped prompts carry one drill balance after mandatory first calibration")
                NoTriples(prompts.ToArray, check)
            Finally
                engine.Cleanup()
            End Try
        Next

        Return $"{passed} passed, 0 failed. Beginner equal-set distribution, focused drill mix, active pools, reset and engine integration."
    End Function

    Private Function MakeProfile(letters As String) As ClassTrainerProfile
        Dim profile As New ClassTrainerProfile
        profile.Settings.LessonOrder = "Custom"
        profile.Settings.CustomLessonOrder = letters
        ' The level is one less than the letter count, and the tests treat every given letter as
        ' active.
        profile.CurrentKochLevel = letters.Length - 1
        Return profile
    End Function

    Private Function MakeRandom(kind As String) As Func(Of Double)
        Dim state As ULong = 12345
        Return Function()
                   If kind = "low" Then Return 0.0
                   If kind = "high" Then Return 0.999999
                   ' This is a linear congruential step kept to 32 bits. The state stays below
                   ' 2^32, so the product fits in a ULong, and dividing by 2^32 gives a value in
                   ' [0, 1).
                   state = (state * 1664525UL + 1013904223UL) And &HFFFFFFFFUL
                   Return state / 4294967296.0
               End Function
    End Function

    Private Sub NoTriples(picks As Char(), check As Action(Of Boolean, String))
        ' Starting at index 2 compares each character with the two before it, so arrays shorter
        ' than three are never checked.
        For i As Integer = 2 To picks.Length - 1
            check(picks(i) <> picks(i - 1) OrElse picks(i) <> picks(i - 2), "No three consecutive identical characters")
        Next
    End Sub
End Module
End Namespace
