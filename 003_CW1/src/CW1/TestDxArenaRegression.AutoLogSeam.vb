Namespace CW1
''' <summary>
''' The auto-log seam that TestDxArenaRegression (CwArena piece 6) drives on the engine: a QSO with
''' callText (CQ zone 14) has just completed, the keyed call and the CALL box hold what is given,
''' then AUTO LOG runs. Test code only.
''' </summary>
Partial Public Class ClassContestArenaEngine

    Private Sub UpdateAutoLogEntry(callText As String, keyed As String, box As String)
        Dim station As New QsoPersona With {.Callsign = callText, .CqZone = 14, .RstGiven = 599, .CopyProbability = 1.0}
        Dim completed As New ClassContestCaller(station, New ClassQsoSimOperator(Nothing, station, _cfg.Style.Id, _cfg.MyCall,
                                                                                 QsoOperatorState.Done, _cfg.Contest, True)) With {
            .State = ContestCallerState.Gone}
        GetType(ClassContestCallerPool).GetField("_lastCompleted", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).
            SetValue(_pool, completed)
        _autoCall = keyed
        AutoLogEntryCall = box
        AutoLogCompletedQso()
    End Sub

End Class
End Namespace
