Namespace CW1
Partial Friend Class ClassContestCallerPool

    ''' <summary>The pool's live rules: the engine changes them in place while the session runs.</summary>
    Friend ReadOnly Property Config As ContestPoolConfig
        Get
            Return _cfg
        End Get
    End Property

    ''' <summary>A station heard calling in the pile: a caller of the pool's own making under the
    ''' heard call, waiting, that calls on for at most <paramref name="patience"/> overs. Its heard
    ''' words tell whether it gave a member number (an FOC member in the Marathon).</summary>
    Friend Function ObserveStationHeard(callsign As String, heardWords As String(), contest As ClassContestDefinition,
                                        patience As Integer) As ClassContestCaller
        Dim persona = _createPersona?.Invoke()
        If persona Is Nothing Then Return Nothing
        persona.Callsign = If(callsign, "").Trim().ToUpperInvariant()
        persona.ClubMember = If(heardWords, {}).Any(Function(w) Not String.IsNullOrWhiteSpace(w) AndAlso w.Trim().All(AddressOf Char.IsDigit))
        Dim op As New ClassQsoSimOperator(ClassQsoContentGenerator.Instance, persona, _cfg.StyleId, _cfg.UserCall,
                                          QsoOperatorState.AnsweredCq, If(contest, _cfg.Contest), True) With {.ToldContest = persona.ClubMember}
        Dim caller As New ClassContestCaller(persona, op) With {.Patience = patience, .PitchOffsetHz = _rnd.Next(-350, 351)}
        caller.FrequencyHz = BandHzFor(caller.PitchOffsetHz)
        AddWaitingCaller(caller)
        Return caller
    End Function

End Class
End Namespace
