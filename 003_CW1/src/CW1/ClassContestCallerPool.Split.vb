Namespace CW1
''' <summary>The callers of the pool as it makes them, and where the DX side's split pile calls:
''' 3 to 18 kHz above the DX's TX frequency, crowding the announced spot (up 5) until the first
''' QSO and then where the DX last worked, the rest in clusters and spread over the window.</summary>
Partial Friend Class ClassContestCallerPool

    Private Const SplitLowHz As Double = 3000
    Private Const SplitHighHz As Double = 18000
    Private Const SplitSpotHz As Double = 5000
    ''' <summary>A new caller answering the user's CQ, at his pitch and band frequency (on the DX
    ''' side in the split window, patient enough for a long wait); Nothing when no station is left.</summary>
    Private Function CreateCaller() As ClassContestCaller
        Dim persona = _createPersona?.Invoke()
        If persona Is Nothing Then Return Nothing
        Dim op As New ClassQsoSimOperator(ClassQsoContentGenerator.Instance, persona, _cfg.StyleId, _cfg.UserCall,
                                          QsoOperatorState.AnsweredCq, _cfg.Contest, True)
        Dim caller As New ClassContestCaller(persona, op) With {
            .PitchOffsetHz = CInt(RandomCallerPitchHz(0, Nothing, _rnd)), .Amplitude = 0.3 + 0.6 * _rnd.NextDouble(),
            .QsbPercent = If(_cfg.QsbEnabled, persona.QsbPercent, 0), .FlutterPercent = If(_cfg.FlutterEnabled, persona.FlutterPercent, 0)}
        If _cfg.DxSideSplit Then
            caller.FrequencyHz = UserTxHz() + CLng(SplitCallerOffsetHz())
            caller.Patience = Math.Max(caller.Patience, 15 + _rnd.Next(11))
        Else
            caller.FrequencyHz = BandHzFor(caller.PitchOffsetHz)
        End If
        Return caller
    End Function

    ''' <summary>A split caller's offset above the TX frequency: more than half crowd the spot the
    ''' pile watches (up 5 until the first QSO, then where the DX last worked), a quarter sit in
    ''' the pile's clusters, the rest anywhere in the window.</summary>
    Private Function SplitCallerOffsetHz() As Double
        Dim clusters = _splitClustersHz
        If clusters Is Nothing OrElse clusters.Count = 0 Then
            clusters = New List(Of Double) From {SplitLowHz + _rnd.NextDouble() * (SplitHighHz - SplitLowHz),
                                                 SplitLowHz + _rnd.NextDouble() * (SplitHighHz - SplitLowHz)}
            _splitClustersHz = clusters
        End If
        Dim spot = If(Double.IsNaN(_splitHotSpotHz) OrElse _splitHotSpotHz <= 0, SplitSpotHz, _splitHotSpotHz)
        Dim pick = _rnd.NextDouble()
        Dim offset As Double
        If pick < 0.55 Then
            offset = spot + (_rnd.NextDouble() * 2 - 1) * 800
        ElseIf pick < 0.8 Then
            offset = clusters(_rnd.Next(clusters.Count)) + (_rnd.NextDouble() * 2 - 1) * 1000
        Else
            offset = SplitLowHz + _rnd.NextDouble() * (SplitHighHz - SplitLowHz)
        End If
        Return Math.Max(SplitLowHz, Math.Min(SplitHighHz, offset))
    End Function

    ''' <summary>After a QSO without the own call from the third on, that share of eight of the
    ''' waiting pile gives up (all once the callers are silenced).</summary>
    Private Sub ThinPileAfterQso()
        Dim share = If(CallersSilenced, 1.0, If(OwnCallGapQsos >= 3, OwnCallGapQsos / 8.0, 0.0))
        If share <= 0 Then Return
        SyncLock _lock
            For Each gone In _callers.Where(Function(c) c.State = ContestCallerState.Waiting AndAlso _rnd.NextDouble() < share).ToList()
                gone.State = ContestCallerState.Gone
                _callers.Remove(gone)
                If _standingBy Is gone Then _standingBy = Nothing
            Next
        End SyncLock
    End Sub

End Class
End Namespace
