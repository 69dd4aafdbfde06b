Namespace CW1
Partial Module TestDxArenaRegression

    ' The claim roll the next QrmPileUpText takes: the rolls are walked in turn, so a sample of ten
    ' openings covers every claim.
    Private _qrmClaimRoll As Integer

    ''' <summary>The frequency claim a QRM stranger opens with (the pool's opening for a claim roll).</summary>
    Private Function QrmPileUpText() As String
        Dim claim = _qrmClaimRoll Mod 10
        _qrmClaimRoll += 1
        Return ClassContestCallerPool.QrmStrangerOpening(6, False, claim, "").Item1
    End Function

    ''' <summary>A contest station's operator as the band runs it: it calls CQ in the contest and
    ''' works the operator's call.</summary>
    Private Function ContestSimOp(persona As QsoPersona, style As QsoStyleDefinition, contest As ClassContestDefinition,
                                  Optional userCall As String = "DL2CC") As ClassQsoSimOperator
        Return New ClassQsoSimOperator(ClassQsoContentGenerator.Instance, persona, style.Id, userCall,
                                       QsoOperatorState.Cqing, contest, False)
    End Function

End Module
End Namespace
