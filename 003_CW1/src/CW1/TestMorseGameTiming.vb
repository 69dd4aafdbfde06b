' Checks the balloon game's size-dependent timing helpers and returns a plain-text report instead
' of throwing. Fixed-value checks pin the floor position and rise scale. A grid of canvas heights
' and levels checks that crossing time stays constant, and a last loop checks the ceiling band
' scaling. Every check updates the shared pass and fail counters, either through AssertNear or
' inline.
Imports System.Text

Namespace CW1
Friend Module TestMorseGameTiming
    Public Function RunTests() As String
        Dim output As New StringBuilder()
        Dim passed As Integer = 0
        Dim failed As Integer = 0

        ' The 633 px build is the original tuning reference: 555 px of visible
        ' travel, ending 78 px above the physical bottom edge.
        AssertNear(output, passed, failed, "floor sits 78 px above the canvas bottom", 555, FormMorseGame.CalculatePlayFloorY(633))
        AssertNear(output, passed, failed, "floor never rises above the first row", 102, FormMorseGame.CalculatePlayFloorY(100))
        AssertNear(output, passed, failed, "reference runway unchanged", 1, FormMorseGame.CalculateRiseScale(633))
        AssertNear(output, passed, failed, "twice the travel moves twice as fast", 2, FormMorseGame.CalculateRiseScale(1196))
        ' Both 0 and 70 expect 1/563, so zero or negative travel must count as one pixel, which
        ' keeps later divisions finite.
        AssertNear(output, passed, failed, "short canvas remains finite", 0.0017761989342806395, FormMorseGame.CalculateRiseScale(0))
        AssertNear(output, passed, failed, "ceiling-only canvas remains finite", 0.0017761989342806395, FormMorseGame.CalculateRiseScale(70))
        Dim canvasHeights() As Integer = {320, 480, 633, 900, 1266, 2400}
        For Each canvasHeight In canvasHeights
            For Each level In {1, 5, 10, 50}
                ' Spacing grows 12 px per level from 55 at level 1, so level 5 gives 103.
                Dim naturalSpacing As Double = 55 + (level - 1) * 12.0
                Dim floorY As Integer = FormMorseGame.CalculatePlayFloorY(canvasHeight)
                Dim traverseSeconds As Double = (floorY - 70) / (naturalSpacing * FormMorseGame.CalculateRiseScale(floorY))

                ' Crossing from y 70 to the floor must take 563 / spacing seconds at every height,
                ' the same time as the reference runway, so the rise scale must grow with the
                ' travel.
                AssertNear(output, passed, failed,
                           $"height {canvasHeight}, level {level}",
                           563 / naturalSpacing,
                           traverseSeconds)
            Next
        Next
        For Each canvasHeight In {480, 633, 900, 2400}
            Dim floorY As Integer = FormMorseGame.CalculatePlayFloorY(canvasHeight)
            Dim ceilingScale As Double = FormMorseGame.CalculateCeilingBandScale(floorY)
            ' The scale must stretch the band above y 70 so its far end lands exactly on the
            ' floor; at 633 the floor is 555, which implies a scale of 555/485.
            AssertNear(output, passed, failed, $"height {canvasHeight}: floor stays fixed", floorY, (floorY - 70) * ceilingScale)
            ' At 633 this gives about 366, which is above the 555 floor.
            Dim actualRowTop As Double = 320 * ceilingScale

            If actualRowTop < floorY Then
                passed += 1
                output.AppendLine($"PASS: height {canvasHeight}: five rows end above the floor")
            Else
                failed += 1
                output.AppendLine($"FAIL: height {canvasHeight}: five rows end at {actualRowTop}, floor {floorY}")
            End If
        Next

        ' The summary is inserted only after every check has run, so the counts are final.
        output.Insert(0, $"Balloon timing tests: {passed} passed, {failed} failed.{vbCrLf}")
        Return output.ToString()
    End Function

    Private Sub AssertNear(output As StringBuilder, ByRef passed As Integer, ByRef failed As Integer, name As String, expected As Double, actual As Double)
        ' NaN or infinity always fails, and the 1e-9 tolerance absorbs floating-point rounding.
        If IsFinite(actual) AndAlso Math.Abs(expected - actual) < 0.000000001 Then
            passed += 1
            output.AppendLine("PASS: " & name)
        Else
            failed += 1
            output.AppendLine($"FAIL: {name}: expected {expected}, got {actual}")
        End If
    End Sub
End Module
End Namespace
