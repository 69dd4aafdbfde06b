' Checks the Morse trainer progress summary against a fixed local "today" and hand-built profiles
' and session entries. It exercises practice-time text, practice-day streaks, character accuracy
' and the summary card as a whole. Each check goes through a local assertion that throws with the
' check's label at the first failure. So the run stops there, and the returned string counts only
' passed checks.
Imports CW1

Namespace CW1
Module TestMorseTrainerProgressSummary

    Public Function RunTests() As String
        Dim pass = 0
        ' A failed check throws InvalidOperationException carrying its label, so no later check
        ' runs and pass counts only the checks reached.
        Dim t As Action(Of Boolean, String) = Sub(ok As Boolean, label As String)
                                                  If Not ok Then Throw New InvalidOperationException(label)
                                                  pass += 1
                                              End Sub

        ' Evening of the fixed day, so that entries made by daysAgo(0, 8) and daysAgo(0, 17) both
        ' fall earlier on the same local day.
        Dim today = New Date(2026, 11, 3, 18, 0, 0, DateTimeKind.Local)
        ' Joins the value and the label with " / ", so one string comparison checks both parts of
        ' the tuple.
        Dim days = Function(entries As IEnumerable(Of TrainerSessionEntry)) As String
                       Dim d = ClassMorseTrainerProgressSummary.GetPracticeDays(entries, today)
                       Return $"{d.Item1} / {d.Item2}"
                   End Function

        Dim emptyP = New ClassTrainerProfile
        t(ClassMorseTrainerProgressSummary.Build(emptyP, today) Is Nothing, "No card without a finished session")

        t(ClassMorseTrainerProgressSummary.FormatPracticeTime(0.4) = "< 1 min", "Under a minute")
        ' 35.8 is expected as "35 min", so minutes are cut off rather than rounded.
        t(ClassMorseTrainerProgressSummary.FormatPracticeTime(35.8) = "35 min", "Minutes only")
        t(ClassMorseTrainerProgressSummary.FormatPracticeTime(60) = "1 h", "Whole hour")
        ' 252 minutes is 4 hours (240) and 12 minutes.
        t(ClassMorseTrainerProgressSummary.FormatPracticeTime(252) = "4 h 12 min", "Hours and minutes")

        t(days({0, 1, 2, 3, 4, 5}.Select(Function(n) daysAgo(n))) _
          = "6 days / in a row", "Six days ending today")
        t(days({1, 2, 3}.Select(Function(n) daysAgo(n))) _
          = "3 days / in a row", "Streak ending yesterday still counts")
        t(days(
            {daysAgo(0, 8), daysAgo(0, 17), daysAgo(1, 9)}) = "2 days / in a row",
          "Several sessions on one day count once")
        t(days(
            {daysAgo(0, 9), daysAgo(4, 9)}) = "Today / last practiced", "First day after a break")
        t(days(
            {daysAgo(1, 9), daysAgo(5, 9)}) = "Yesterday / last practiced", "Yesterday after a break")
        t(days(
            {daysAgo(3, 9), daysAgo(4, 9), daysAgo(5, 9)}) = "3 days ago / last practiced",
          "Streak broken three days ago")

        ' The practice level of 3 is below the Koch level of 18. The checks below expect it to
        ' change neither the lesson (18 of 40, with 17 passed, 17 / 40 = 0.425) nor the 19 learned
        ' characters.
        Dim p = New ClassTrainerProfile With {
            .CurrentKochLevel = 18,
            .PracticeLevelOverride = 3
        }
        p.Stats.TotalTrainingTimeMinutes = 252
        p.SessionHistory.Add(daysAgo(1))
        Dim last = daysAgo(0)
        ' 93.6 % is expected to show as "94 %".
        last.Accuracy = 0.936
        p.SessionHistory.Add(last)
        Dim kStats As New SymbolState With {.Seen = 30}
        ' K: 20 of 20 recent results right gives 100 % (Good). Y below: 10 of 20 gives 50 %
        ' (Weak).
        kStats.RecentResults.AddRange(Enumerable.Repeat(True, 20))
        Dim yStats As New SymbolState With {.Seen = 12}
        yStats.RecentResults.AddRange(Enumerable.Repeat(True, 10))
        yStats.RecentResults.AddRange(Enumerable.Repeat(False, 10))
        p.Symbols("K") = kStats
        p.Symbols("Y") = yStats

        Dim c = ClassMorseTrainerProgressSummary.Build(p, today)
        t(c.Lesson = 18 AndAlso c.LessonCount = 40, "Lesson 18 of 40")
        t(Math.Abs(c.PassedFraction - 0.425) < 0.000001, "Ring shows 17 lessons passed")
        t(c.PracticeTime = "4 h 12 min", "Practice time")
        t(c.DaysValue = "2 days" AndAlso c.DaysLabel = "in a row", "Days tile")
        t(c.LastAccuracy = "94 %", "Last session accuracy rounds half up")
        ' Expected 45 / 50 = 0.9, taken from the character counts rather than from Accuracy 0.5.
        Dim groupEntry = New TrainerSessionEntry With {.Accuracy = 0.5, .TotalCharacters = 50, .CorrectCharacters = 45}
        t(Math.Abs(ClassMorseTrainerProgressSummary.SessionCharacterAccuracy(groupEntry) - 0.9) < 0.000001,
          "A group session counts characters, not whole groups")
        t(c.Characters.Count = 19, "The practice level never shrinks the learned set")
        t(c.Characters(0).Character = "K"c AndAlso c.Characters(0).Band = ClassMorseTrainerProgressSummary.AccuracyBand.Good _
          AndAlso c.Characters(0).Percent = 100, "K is good at 100 %")
        t(c.Characters(1).Band = ClassMorseTrainerProgressSummary.AccuracyBand.None _
          AndAlso c.Characters(1).Percent Is Nothing, "M was never asked")
        t(c.Characters(18).Character = "Y"c AndAlso c.Characters(18).Band = ClassMorseTrainerProgressSummary.AccuracyBand.Weak _
          AndAlso c.Characters(18).Percent = 50, "Y is weak at 50 %")
        t(c.NewestCharacter = "Y"c, "Y is the newest character")

        Return $"Morse Trainer progress summary: {pass} passed, 0 failed."
    End Function

    ''' <summary>
    ''' Builds an entry ending at the given local hour n days before the fixed day, stored as UTC,
    ''' with accuracy 0.9.
    ''' </summary>
    Private Function daysAgo(n As Integer, Optional hour As Integer = 9) As TrainerSessionEntry
        Dim e As New TrainerSessionEntry
        Dim l = New Date(2026, 11, 3, hour, 0, 0, DateTimeKind.Local)
        l = l.AddDays(-n)
        e.EndedUtc = l.ToUniversalTime
        e.Accuracy = 0.9
        Return e
    End Function

End Module
End Namespace
