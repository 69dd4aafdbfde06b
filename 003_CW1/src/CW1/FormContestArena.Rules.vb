Namespace CW1
Partial Class FormContestArena

    ''' <summary>The S-meter's reading of the own key down (S9).</summary>
    Private Const TxMeterLevel As Double = 0.833

    ''' <summary>STEP clicks of a knob chord: the top knob one, the lower five, the pressed top
    ''' knob ten; the button (slot 0) tunes nothing.</summary>
    Friend Shared Function VfoKnobClicks(slot As Integer) As Integer
        Select Case slot
            Case 1 : Return -1
            Case 2 : Return 1
            Case 3 : Return -10
            Case 4 : Return 10
            Case 5 : Return -5
            Case 6 : Return 5
            Case Else : Return 0
        End Select
    End Function

    ''' <summary>The own QTH a QSO style sends: a blank QTH goes out as MY QTH, a reference style
    ''' sends its reference (blank stays blank), a style without QTH sends none.</summary>
    Friend Shared Function QsoOwnQth(style As QsoStyleDefinition, typed As String) As String
        Dim qth = If(typed, "").Trim().ToUpperInvariant()
        If style Is Nothing OrElse Not style.ShowQth Then Return ""
        If style.QthIsReference Then Return qth
        Return If(qth.Length = 0, "MY QTH", qth)
    End Function

    ''' <summary>A call whose prefix is complete: a digit follows a letter somewhere in it
    ''' (K1, LT1, 4X4, 3DA0, 1A0).</summary>
    Friend Shared Function HasCompletePrefix(callsign As String) As Boolean
        Dim c = If(callsign, "").Trim().ToUpperInvariant()
        For i = 1 To c.Length - 1
            If Char.IsDigit(c(i)) AndAlso Char.IsLetter(c(i - 1)) Then Return True
        Next
        Return False
    End Function

    ''' <summary>The S-meter needle: key down reads the TX level, key up inside the own over
    ''' reads nothing, receive reads the detector (S9 at the TX level).</summary>
    Friend Shared Function MeterReading(amplitude As Double, keyDown As Boolean, inOwnOver As Boolean) As Double
        If keyDown Then Return TxMeterLevel
        If inOwnOver Then Return 0
        Return Math.Min(1.0, Math.Max(0.0, ClassQsoContentGenerator.MeterSUnits(amplitude) / 9.0 * TxMeterLevel))
    End Function
End Class
End Namespace
