' Tests the caret-based answer editing helpers and the submit-length rule of
' ClassBalloonAnswerEntry, and returns the results as a text report. RunTests passes fixed inputs
' to each helper and hands every result to Check or CheckInt. Those compare it with the expected
' value, update the shared passed or failed counter by reference and append a PASS or FAIL line.
' The summary line is placed at the top of the report only after every check has run, so its
' counts are final.
Option Strict On
Option Explicit On

Namespace CW1

Friend Module TestBalloonAnswerEntry

    Friend Function RunTests() As String
        Dim output As New System.Text.StringBuilder
        Dim passed As Integer = 0
        Dim failed As Integer = 0

        ' Each expectation pairs a text with a caret index. Inserting X at index 2 of CQTEST gives
        ' CQXTEST, with the caret moved past the new character to 3.
        Check(output, passed, failed, "insert in the middle", "CQXTEST", 3, ClassBalloonAnswerEntry.InsertAtCaret("CQTEST", 2, "X"))
        ' Backspace at caret 4 removes the E at index 3, giving CQTST with the caret at 3. Delete
        ' at 2 removes the T at index 2 and leaves the caret where it was.
        Check(output, passed, failed, "backspace before the caret", "CQTST", 3, ClassBalloonAnswerEntry.EditAtCaret("CQTEST", 4, Keys.Back))
        Check(output, passed, failed, "delete after the caret", "CQEST", 2, ClassBalloonAnswerEntry.EditAtCaret("CQTEST", 2, Keys.Delete))
        Check(output, passed, failed, "home", "CQTEST", 0, ClassBalloonAnswerEntry.EditAtCaret("CQTEST", 3, Keys.Home))
        Check(output, passed, failed, "end", "CQTEST", 6, ClassBalloonAnswerEntry.EditAtCaret("CQTEST", 1, Keys.End))
        ' The caret is expected relative to the visible window. Caret 10 at width 5 shows FGHIJ
        ' with the caret at 5. Caret 2 cannot be centred without starting before index 0, so the
        ' window stays at ABCDE.
        Check(output, passed, failed, "slice keeps the tail at the end", "FGHIJ", 5, ClassBalloonAnswerEntry.VisibleCaretSlice("ABCDEFGHIJ", 10, 5))
        Check(output, passed, failed, "slice keeps the head near the start", "ABCDE", 2, ClassBalloonAnswerEntry.VisibleCaretSlice("ABCDEFGHIJ", 2, 5))
        Check(output, passed, failed, "backspace at the start does nothing", "AB", 0, ClassBalloonAnswerEntry.EditAtCaret("AB", 0, Keys.Back))
        Check(output, passed, failed, "delete at the end does nothing", "AB", 2, ClassBalloonAnswerEntry.EditAtCaret("AB", 2, Keys.Delete))
        Check(output, passed, failed, "left stops at the start", "AB", 0, ClassBalloonAnswerEntry.EditAtCaret("AB", 0, Keys.Left))
        Check(output, passed, failed, "right stops at the end", "AB", 2, ClassBalloonAnswerEntry.EditAtCaret("AB", 2, Keys.Right))
        Check(output, passed, failed, "other keys leave the answer alone", "AB", 1, ClassBalloonAnswerEntry.EditAtCaret("AB", 1, Keys.Up))
        ' Carets outside the text are expected to be clamped to between 0 and the text length
        ' before inserting, and a Nothing answer is expected to act as empty.
        Check(output, passed, failed, "caret past the end is clamped", "ABX", 3, ClassBalloonAnswerEntry.InsertAtCaret("AB", 99, "X"))
        Check(output, passed, failed, "negative caret is clamped", "XAB", 1, ClassBalloonAnswerEntry.InsertAtCaret("AB", -4, "X"))
        Check(output, passed, failed, "empty answer edits safely", "", 0, ClassBalloonAnswerEntry.EditAtCaret(Nothing, 0, Keys.Back))
        Check(output, passed, failed, "short answer fits the slice whole", "ABC", 1, ClassBalloonAnswerEntry.VisibleCaretSlice("ABC", 1, 10))
        ' With room on both sides, caret 4 at width 5 starts the window at 2, so it shows CDEFG
        ' with the caret at 2.
        Check(output, passed, failed, "slice centres a middle caret", "CDEFG", 2, ClassBalloonAnswerEntry.VisibleCaretSlice("ABCDEFGHIJ", 4, 5))

        ' A wrongly typed character is removed with Backspace and replaced.
        Dim corrected As ClassBalloonAnswerEntry.AnswerState = ClassBalloonAnswerEntry.InsertAtCaret("", 0, "X")
        ' Each step passes on the previous state's Text and Caret, giving X@1, then empty@0, then
        ' K@1, then KM@2.
        corrected = ClassBalloonAnswerEntry.EditAtCaret(corrected.Text, corrected.Caret, Keys.Back)
        corrected = ClassBalloonAnswerEntry.InsertAtCaret(corrected.Text, corrected.Caret, "K")
        corrected = ClassBalloonAnswerEntry.InsertAtCaret(corrected.Text, corrected.Caret, "M")
        Check(output, passed, failed, "corrected group reads KM", "KM", 2, corrected)

        CheckInt(output, passed, failed, "CHAR submits at 1", 1, ClassBalloonAnswerEntry.ExpectedSubmitLength("Characters", 3))
        For Each groupSize As Integer In {2, 3, 4, 5}
            CheckInt(output, passed, failed, $"GROUP {groupSize} submits at {groupSize}", groupSize, ClassBalloonAnswerEntry.ExpectedSubmitLength("Groups", groupSize))
        Next
        ' In group mode the size is expected to be clamped to between 2 and 5, so 1 gives 2 and 9
        ' gives 5.
        CheckInt(output, passed, failed, "GROUP below range clamps to 2", 2, ClassBalloonAnswerEntry.ExpectedSubmitLength("Groups", 1))
        CheckInt(output, passed, failed, "GROUP above range clamps to 5", 5, ClassBalloonAnswerEntry.ExpectedSubmitLength("Groups", 9))
        ' Words and callsigns are expected to return 0, which the labels read as waiting for Enter
        ' rather than a fixed length.
        CheckInt(output, passed, failed, "WORD waits for Enter", 0, ClassBalloonAnswerEntry.ExpectedSubmitLength("Words", 2))
        CheckInt(output, passed, failed, "CALLSIGN waits for Enter", 0, ClassBalloonAnswerEntry.ExpectedSubmitLength("Callsigns", 2))

        output.Insert(0, $"Balloon answer entry tests: {passed} passed, {failed} failed.{vbCrLf}")
        Return output.ToString
    End Function

    Private Sub Check(output As System.Text.StringBuilder, ByRef passed As Integer, ByRef failed As Integer, name As String, expectedText As String, expectedCaret As Integer, actual As ClassBalloonAnswerEntry.AnswerState)
        ' A state passes only when both the text and the caret match. A failure line shows each
        ' value as text@caret.
        If actual.Text = expectedText AndAlso actual.Caret = expectedCaret Then
            passed += 1
            output.AppendLine("PASS: " & name)
        Else
            failed += 1
            output.AppendLine($"FAIL: {name}: expected '{expectedText}'@{expectedCaret}, got '{actual.Text}'@{actual.Caret}")
        End If
    End Sub

    Private Sub CheckInt(output As System.Text.StringBuilder, ByRef passed As Integer, ByRef failed As Integer, name As String, expected As Integer, actual As Integer)
        If actual = expected Then
            passed += 1
            output.AppendLine("PASS: " & name)
        Else
            failed += 1
            output.AppendLine($"FAIL: {name}: expected {expected}, got {actual}")
        End If
    End Sub

End Module

End Namespace
